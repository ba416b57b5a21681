/*
 * Assigns a new property value and raises PropertyChanged only when it differs from the current
 * one, returning whether it did. Both public extension overloads funnel into the private method:
 * one writes through a field reference, the other through a setter delegate. Equality uses the
 * supplied comparer or the default one.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Live.Stand.Common
{
    public static class InpcHelper
    {
        public static bool ChangeProperty<T>(this PropertyChangedEventHandler propertyChanged, ref T field, T value, object sender, IEqualityComparer<T> comparer = null, [CallerMemberName] string propertyName = null) => ChangeProperty(propertyChanged, ref field, null, value, sender, comparer, propertyName);

        /// <summary>
        /// oldValue is a local copy passed by ref only for comparison; since set is non-null here,
        /// the private method stores through the delegate instead.
        /// </summary>
        public static bool ChangeProperty<T>(this PropertyChangedEventHandler propertyChanged, T oldValue, Action<T> set, T value, object sender, IEqualityComparer<T> comparer = null, [CallerMemberName] string propertyName = null) => ChangeProperty(propertyChanged, ref oldValue, set, value, sender, comparer, propertyName);

        private static bool ChangeProperty<T>(PropertyChangedEventHandler propertyChanged, ref T field, Action<T> set, T value, object sender, IEqualityComparer<T> comparer, string propertyName)
        {
            comparer = comparer ?? EqualityComparer<T>.Default;

            var changed = !comparer.Equals(field, value);

            if (changed)
            {
                if (set == null)
                {
                    field = value;
                }
                else
                {
                    set(value);
                }


                // Raised after storing, so the new value is already in place when handlers run;
                // with no subscribers the null-conditional skips the call.
                propertyChanged?.Invoke(sender, new PropertyChangedEventArgs(propertyName));
            }

            return changed;
        }
    }
}
