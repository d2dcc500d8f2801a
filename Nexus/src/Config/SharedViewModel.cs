using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Threading;

namespace Nexus.Config
{
    /// <summary>
    /// Base for WPF-bound settings. Property changes raise PropertyChanged, and collection changes
    /// are marshalled to each listener's dispatcher.
    /// </summary>
    public abstract class SharedViewModel : INotifyPropertyChanged, INotifyCollectionChanged
    {
        // These two events can be used by any child class to notify the UI of a change
        public event PropertyChangedEventHandler PropertyChanged;
        public event NotifyCollectionChangedEventHandler CollectionChanged;


        protected virtual void OnPropertyChanged([CallerMemberName] string propName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propName));

        }
        protected virtual void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            var eh = CollectionChanged;
            if (eh != null)
            {
                // A handler owned by another UI thread gets a Reset queued on its dispatcher
                // instead of the original args, so it re-reads the whole collection. Other
                // handlers get e directly on the caller's thread.
                foreach (NotifyCollectionChangedEventHandler nh in eh.GetInvocationList())
                {
                    var dispObj = nh.Target as DispatcherObject;
                    var dispatcher = dispObj?.Dispatcher;
                    if (dispatcher != null && dispatcher.CheckAccess() == false)
                    {
                        dispatcher.BeginInvoke(
                          (Action)(() => nh(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))), DispatcherPriority.DataBind);
                    }
                    else
                        nh(this, e);
                }
            }
        }

        protected virtual void SetValue<T>(ref T field, T value, [CallerMemberName] string propName = "")
        {
            // An equal value raises no notification.
            if (EqualityComparer<T>.Default.Equals(field, value))
                return;

            field = value;
            // Let WPF know it should update the UI based on this binding
            OnPropertyChanged(propName);
        }

        // Call this method instead of doing field = value,
        // to avoid notifications when the value isn't actually changing,
        // Overload to be able to use functions as well. 
        protected virtual void SetValue<T>(Action<T> setter, T value, [CallerMemberName] string propName = "")
        {
            if (setter == null)
                throw new ArgumentNullException(nameof(setter));

            // This overload always notifies, even when the value did not change.
            setter(value);
            // Let WPF know it should update the UI based on this binding
            OnPropertyChanged(propName);
        }

        public void RefreshModel()
        {
            // Raises a change for every public property so bindings re-read all values.
            foreach (var property in GetType().GetProperties())
                OnPropertyChanged(property.Name);

        }
    }
}
