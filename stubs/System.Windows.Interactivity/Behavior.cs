// Stand-in for System.Windows.Interactivity.Behavior<T> (Blend SDK behaviours,
// System.Windows.Interactivity.dll): a behaviour bound to one element of type T. Attach and Detach
// run OnAttached and OnDetaching; no first-commit XAML uses the Interaction.Behaviors property, so
// it is not here.
namespace System.Windows.Interactivity
{
    public abstract class Behavior<T> : DependencyObject where T : DependencyObject
    {
        protected T AssociatedObject { get; private set; }

        public void Attach(DependencyObject dependencyObject)
        {
            AssociatedObject = (T)dependencyObject;
            OnAttached();
        }

        public void Detach()
        {
            OnDetaching();
            AssociatedObject = null;
        }

        protected virtual void OnAttached() { }

        protected virtual void OnDetaching() { }
    }
}
