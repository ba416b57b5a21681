/*
 * Gives derived classes property-change notification. Both ChangeProperty overloads pass the
 * event's current handlers, the new value, an optional comparer and the calling member's name to
 * InpcHelper, with this object as the sender. RaisePropertyChanged raises the event directly.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.ComponentModel; 

namespace Live.Stand.Common
{
    public class InpcBaseClass : System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        //********************************************************************
        protected bool ChangeProperty<T>(
            ref T field,
            T value,
            IEqualityComparer<T> comparer = null,
            [CallerMemberName] string propertyName = null)
        {
           // The field is passed by reference so the helper can assign it, and propertyName
           // defaults to the calling property's name.
           return InpcHelper.ChangeProperty<T>(PropertyChanged, ref field, value, this, comparer, propertyName);
        }

        //********************************************************************
        protected bool ChangeProperty<T>(
             T property,
             Action<T> set,
             T value,
             IEqualityComparer<T> comparer = null,
             [CallerMemberName] string propertyName = null)
        {
            // Takes the current value and a setter delegate in place of a ref field, for
            // properties with no backing field of their own.
            return InpcHelper.ChangeProperty<T>(PropertyChanged, property, set, value, this, comparer, propertyName);
        }

        /// <summary>
        /// Notifies subscribers of the property change.
        /// </summary>
        /// <param name="propertyName">The name of the property; the calling member's name when omitted.</param>
        protected virtual void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            // The null-conditional call skips raising when nothing is subscribed; derived classes
            // may override this notification.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
