/*
 * Sets a property on an object, identified by name or by PropertyInfo. The value comes either from
 * a string converted to the property's type by TypeConverter.ParseAndConvert, or from an object
 * passed through unchanged. The name-based overloads look up the PropertyInfo and delegate to the
 * PropertyInfo overloads.
 */
using System.Reflection;

namespace RENTADEX.Utility
{
    public static class ReflectionHelper
    {
        public static void SetPropertyFromStringValue(
                                            object target,
                                            string propertyName,
                                            string value)
        {
            // GetProperty finds only public properties and returns null for an unknown name; the
            // overload below then fails with NullReferenceException.
            PropertyInfo pi = target.GetType().GetProperty(propertyName);

            ReflectionHelper.SetPropertyFromStringValue(target, pi, value);
        }

        public static void SetPropertyFromStringValue(object target,
                                                    PropertyInfo propertyInfo,
                                                    string value)
        {
            // ParseAndConvert returns null when parsing fails, and reflection stores null into a
            // value-type property as that type's default. So "abc" for an int property sets 0
            // instead of throwing.
            propertyInfo.SetValue(
                        target,
                        TypeConverter.ParseAndConvert(
                                                value,
                                                propertyInfo.PropertyType),
                        null);
        }

        public static void SetPropertyFromValue(object target,
                                                string propertyName,
                                                object value)
        {
            PropertyInfo pi = target.GetType().GetProperty(propertyName);

            ReflectionHelper.SetPropertyFromValue(target, pi, value);
        }

        public static void SetPropertyFromValue(object target,
                                                    PropertyInfo propertyInfo,
                                                    object value)
        {
            propertyInfo.SetValue(target, value, null);
        }
    }
}
