/*
 * Base and helper types for WPF view models. ObservableObject raises PropertyChanged from a
 * property name or from a lambda naming the property, converts byte arrays to frozen bitmaps, and
 * offers Dispose and command hooks for subclasses to override. PropertySupport turns a lambda such
 * as () => Name into "Name". DelegateCommand<T> wraps an execute delegate and an optional
 * can-execute delegate as an ICommand, converting the command parameter to T.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq.Expressions;
using System.Reflection;
using System.Windows;
using System.Windows.Input;
using System.IO;
using System.Windows.Media.Imaging;
using log4net;
namespace WpfInventory.Common.Infrastructure
{
    [Serializable]
    public abstract class ObservableObject : DependencyObject, INotifyPropertyChanged, IDisposable
    {
        /// <summary>
        /// One logger for every subclass, named after ObservableObject rather than after the
        /// subclass.
        /// </summary>
        public static readonly ILog log = LogManager.GetLogger(typeof(ObservableObject));

        /// <summary>
        /// Hook for a view model to create its commands; the base has none.
        /// </summary>
        public virtual void AnmeldenAnCommands()
        {
        }

        /// <summary>
        /// Null or empty data gives null.
        /// </summary>
        public BitmapImage ConvertByteArrayToBitmapImage(byte[] data)
        {
            if (data == null || data.Length == 0)
                return null;
            var image = new BitmapImage();
            using (var ms = new MemoryStream(data))
            {
                image.BeginInit();
                // OnLoad decodes the whole stream at EndInit, so the MemoryStream can be disposed
                // right after; Freeze then makes the image read-only and usable from other
                // threads.
                image.CacheOption = BitmapCacheOption.OnLoad;
                image.StreamSource = ms;
                image.EndInit();
            }
            image.Freeze();
            return image;
        }


        // Verantwortlich für das Anzeigen in der View
        [field: NonSerializedAttribute()]
        public event PropertyChangedEventHandler PropertyChanged;

        // Methode um die PCEvents zu initiieren
        protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, e);
            }
        }

        // Initiiert das Aktualisieren der View
        protected void RaisePropertyChanged<T>(Expression<Func<T>> propertyExpresssion)
        {
            // An expression the helper can't read yields an empty name, which is still raised.
            string propertyName = PropertySupport.ExtractPropertyName<T>(propertyExpresssion);
            RaisePropertyChanged(propertyName);
        }

        // Initiiert das aktualisieren der View
        protected void RaisePropertyChanged(string propertyName)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }


        /// <summary>
        /// Calls to this method are kept only when the calling code is built with DEBUG defined.
        /// </summary>
        [Conditional("DEBUG")]
        [DebuggerStepThrough()]
        public void VerifyPropertyName(string propertyName)
        {
            var myType = TypeDescriptor.GetProperties(this)[propertyName];
        }

        // Anzeigename für den Viewslot im Container (Docking)
        public virtual string DisplayName
        {
            get;
            protected set;
        }

        #region IDisposable Members


        /// <summary>
        /// Only forwards to OnDispose, the hook subclasses override to release their resources.
        /// </summary>
        public void Dispose()
        {
            this.OnDispose();
        }

        protected virtual void OnDispose()
        {
        }


        #endregion
    }


    public static class PropertySupport
    {
        /// <summary>
        /// Accepts only a lambda whose body reads an instance property: () =&gt; this.Title gives
        /// "Title". Null, a field, a static property, or a body wrapped in a conversion (as when a
        /// value-type property is read through Func&lt;object&gt;) gives an empty string.
        /// </summary>
        public static string ExtractPropertyName<T>(Expression<Func<T>> propertyExpresssion)
        {
            if (propertyExpresssion == null)
            {
                return "";
            }

            var memberExpression = propertyExpresssion.Body as MemberExpression;
            if (memberExpression == null)
            {
                return "";
            }

            var property = memberExpression.Member as PropertyInfo;
            if (property == null)
            {
                return "";
            }

            var getMethod = property.GetGetMethod(true);
            if (getMethod.IsStatic)
            {
                return "";
            }

            return memberExpression.Member.Name;
        }
    }

    public class DelegateCommand<T> : ICommand
    {

        readonly Predicate<T> _canExecute;
        readonly Action<T> _execute;

        public DelegateCommand(Action<T> execute)
            : this(execute, null)
        {

        }

        public DelegateCommand(Action<T> execute, Predicate<T> canExecute)
        {
            _execute = execute;
            _canExecute = canExecute;
        }

        public bool CanExecute(object parameter)
        {
            // Without a predicate the command can always run. A null parameter becomes default(T);
            // anything else goes through Convert.ChangeType, so "5" becomes 5 for T = int, and a
            // value that can't be converted throws.
            return _canExecute == null ? true : _canExecute(parameter == null ? default(T) : (T)Convert.ChangeType(parameter, typeof(T)));
        }

        /// <summary>
        /// Raised only when RaiseCanExecuteChanged is called; nothing here ties it to WPF's
        /// automatic requery.
        /// </summary>
        public event EventHandler CanExecuteChanged;

        public void Execute(object parameter)
        {
            _execute(parameter == null ? default(T) : (T)Convert.ChangeType(parameter, typeof(T)));
        }

        public void RaiseCanExecuteChanged()
        {
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(this, EventArgs.Empty);
            }
        }
    }


}
