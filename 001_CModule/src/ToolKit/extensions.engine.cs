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

        /// <summary>
        /// A copy of the whole object graph under <paramref name="obj"/>: every object reached through
        /// its fields (public or not) is copied once, so objects shared inside the graph stay shared in
        /// the copy and cycles (parent links) are kept. Strings, types and delegates (event handlers,
        /// work-code functions) are shared with the original, as a memberwise copy shares them.
        /// </summary>
        public static T DeepClone<T>(this T obj)
        {
            return (T)CopyObject(obj, new Dictionary<object, object>(ReferenceComparer.Instance));
        }

        private static readonly MethodInfo MemberwiseCloneMethod =
            typeof(object).GetMethod("MemberwiseClone", BindingFlags.NonPublic | BindingFlags.Instance);

        private static bool IsKeptAsIs(Type type)
        {
            return type.IsPrimitive || type.IsEnum || type == typeof(string) || type == typeof(decimal)
                || type == typeof(DateTime) || type == typeof(TimeSpan) || type == typeof(DateTimeOffset)
                || type == typeof(Guid) || type.IsPointer || typeof(Type).IsAssignableFrom(type)
                || typeof(MemberInfo).IsAssignableFrom(type);
        }

        private static object CopyObject(object original, Dictionary<object, object> copies)
        {
            if (original == null)
                return null;
            Type type = original.GetType();
            if (IsKeptAsIs(type))
                return original;
            if (original is Delegate)
                return original;
            if (copies.TryGetValue(original, out object done))
                return done;

            object copy = MemberwiseCloneMethod.Invoke(original, null);
            copies.Add(original, copy);

            if (type.IsArray)
            {
                if (!IsKeptAsIs(type.GetElementType()))
                {
                    var array = (Array)copy;
                    foreach (int[] index in ArrayIndexes(array))
                        array.SetValue(CopyObject(array.GetValue(index), copies), index);
                }
                return copy;
            }

            for (Type t = type; t != null; t = t.BaseType)
            {
                foreach (FieldInfo field in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    if (IsKeptAsIs(field.FieldType))
                        continue;
                    field.SetValue(copy, CopyObject(field.GetValue(original), copies));
                }
            }
            return copy;
        }

        private static IEnumerable<int[]> ArrayIndexes(Array array)
        {
            if (array.Length == 0)
                yield break;
            int rank = array.Rank;
            var index = new int[rank];
            for (int d = 0; d < rank; d++)
                index[d] = array.GetLowerBound(d);
            while (true)
            {
                yield return (int[])index.Clone();
                int d = rank - 1;
                while (d >= 0)
                {
                    index[d]++;
                    if (index[d] <= array.GetUpperBound(d))
                        break;
                    index[d] = array.GetLowerBound(d);
                    d--;
                }
                if (d < 0)
                    yield break;
            }
        }

        private sealed class ReferenceComparer : IEqualityComparer<object>
        {
            public static readonly ReferenceComparer Instance = new ReferenceComparer();
            public new bool Equals(object x, object y) => ReferenceEquals(x, y);
            public int GetHashCode(object obj) => RuntimeHelpers.GetHashCode(obj);
        }
    }
}
