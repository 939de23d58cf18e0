// Stand-in for System.Windows.Interactivity.Behavior<T> (Blend SDK behaviours,
// System.Windows.Interactivity.dll): a behaviour bound to one element of type T. No first-commit
// code or XAML attaches a behaviour (there is no Interaction.Behaviors use), so only the members the
// behaviour classes override or read are here.
namespace System.Windows.Interactivity
{
    public abstract class Behavior<T> : DependencyObject where T : DependencyObject
    {
        protected T AssociatedObject { get; }

        protected virtual void OnAttached() { }

        protected virtual void OnDetaching() { }
    }
}
