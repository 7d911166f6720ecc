using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace ToolKit
{
    public static partial class extensions
    {
        /// <summary>
        /// Copies every public instance property that <paramref name="source"/> can read and
        /// <paramref name="target"/> can write, matched by name, where the value fits the target's
        /// property type. Indexers are skipped. The values themselves are not copied (a shallow copy).
        /// </summary>
        public static void CopyPropertiesTo<T, TU>(this T source, TU target)
        {
            if (source == null || target == null)
                return;
            Type targetType = target.GetType();
            foreach (PropertyInfo sp in source.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                if (!sp.CanRead || sp.GetIndexParameters().Length > 0)
                    continue;
                PropertyInfo tp = targetType.GetProperty(sp.Name, BindingFlags.Public | BindingFlags.Instance);
                if (tp == null || !tp.CanWrite || tp.GetSetMethod() == null || tp.GetIndexParameters().Length > 0)
                    continue;
                if (!tp.PropertyType.IsAssignableFrom(sp.PropertyType))
                    continue;
                tp.SetValue(target, sp.GetValue(source, null), null);
            }
        }
    }
}
