/*
 * Picks the desk image resource from the application resources for a state value, for one-way
 * bindings.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Live.Stand.WPF
{
    public class StateToDeeskImageConverter : IValueConverter
    {
        #region Implementation of IValueConverter

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Matching uses ToString() and is case-sensitive; null and any other text fall through
            // to the offline image.
            if (value != null)
            {
                switch (value.ToString())
                {
                    case "offline":
                        return Application.Current.Resources["ImageDeeskOffline"];
                    case "online":
                        return Application.Current.Resources["ImageDeeskOnline"];
                    case "checkedIn":
                        return Application.Current.Resources["ImageDeeskCheckedIn"];
                }
            }
            return Application.Current.Resources["ImageDeeskOffline"];
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Converting back throws, so the binding must be one-way.
            throw new NotImplementedException();
        }

        #endregion
    }
}
