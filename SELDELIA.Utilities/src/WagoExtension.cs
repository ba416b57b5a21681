/*
 * Sets a public property of any object by name through reflection and, in the async overloads,
 * polls with TaskEx.WaitUntil until a read-back property or a given condition confirms it. Those
 * overloads turn any exception, such as a missing property or a timeout, into false; the
 * synchronous one lets exceptions propagate.
 */
using System;
using System.Reflection;
using System.Threading.Tasks;

namespace SELDELIA.Utilities
{
    public static class WagoExtension
    {
        public static async Task<bool> SetProperty(this object obj, string nameOfInputProperty,
            string nameOfOutputProperty, bool value, int timeout = 10000)
        {
            Type type = obj.GetType();
            try
            {
                PropertyInfo inputProperty = type.GetProperty(nameOfInputProperty);
                PropertyInfo outputProperty = type.GetProperty(nameOfOutputProperty);
                bool isSet = Convert.ToBoolean(outputProperty.GetValue(obj));
                inputProperty.SetMethod.Invoke(obj, new object[] { value });
                // Polls every 25 ms until the output property, converted to bool, equals the
                // written value; a timeout throws and so returns false.
                await TaskEx.WaitUntil(() => { return value == Convert.ToBoolean(outputProperty.GetValue(obj)); }, 25, timeout, true);
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        public static async Task<bool> SetProperty(this object obj, string nameOfInputProperty, Func<bool> condition,
            bool value, int timeout = 10000)
        {
            Type type = obj.GetType();
            try
            {
                PropertyInfo inputProperty = type.GetProperty(nameOfInputProperty);
                inputProperty.SetMethod.Invoke(obj, new object[] { value });
                await TaskEx.WaitUntil(condition, 25, timeout, true);
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        public static void SetProperty(this object obj, string nameOfInputProperty, object value)
        {
            Type type = obj.GetType();
            PropertyInfo inputProperty = type.GetProperty(nameOfInputProperty);
            // The setter is looked up on the runtime type.
            inputProperty.SetMethod.Invoke(obj, new object[] { value });
        }
    }
}
