using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;

namespace ToolKit
{
    public static partial class extensions
    {
        /// <summary>
        /// A deep copy of obj: every object reachable through its fields is copied, once each, so
        /// shared and circular references keep their shape in the copy. Strings, primitives, enums,
        /// delegates, types, reflection objects, cultures and encodings are immutable or behaviour
        /// and are shared, and so are live resources (MarshalByRefObject: connections, streams,
        /// controls; handles and threads), which a copy could not duplicate.
        /// </summary>
        public static T DeepClone<T>(this T obj)
        {
            return (T)CloneObject(obj, new Dictionary<object, object>(ReferenceComparer.Instance));
        }

        private static object CloneObject(object source, Dictionary<object, object> copies)
        {
            if (source == null) return null;
            Type type = source.GetType();
            if (IsShared(type)) return source;
            if (copies.TryGetValue(source, out object done)) return done;

            if (type.IsArray)
            {
                Array array = (Array)source;
                Array copyArray = (Array)array.Clone();
                copies[source] = copyArray;
                if (!IsShared(type.GetElementType()))
                {
                    int[] index = new int[array.Rank];
                    CopyArray(array, copyArray, 0, index, copies);
                }
                return copyArray;
            }

            if (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Dictionary<,>))
            {
                // Rebuilt rather than copied field by field: the buckets follow the keys' hash
                // codes, which change for copied keys. The comparer is kept.
                object comparer = type.GetProperty("Comparer").GetValue(source, null);
                IDictionary copyDictionary = (IDictionary)Activator.CreateInstance(type, comparer);
                copies[source] = copyDictionary;
                foreach (DictionaryEntry entry in (IDictionary)source)
                    copyDictionary.Add(CloneObject(entry.Key, copies), CloneObject(entry.Value, copies));
                return copyDictionary;
            }

            object copy = FormatterServices.GetUninitializedObject(type);
            copies[source] = copy;
            for (Type t = type; t != null; t = t.BaseType)
            {
                foreach (FieldInfo f in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    // A pointer field is an address, copied as it is.
                    object value = f.GetValue(source);
                    f.SetValue(copy, f.FieldType.IsPointer ? value : CloneObject(value, copies));
                }
            }
            return copy;
        }

        private static void CopyArray(Array source, Array copy, int dimension, int[] index, Dictionary<object, object> copies)
        {
            int lower = source.GetLowerBound(dimension), upper = source.GetUpperBound(dimension);
            for (int i = lower; i <= upper; i++)
            {
                index[dimension] = i;
                if (dimension < source.Rank - 1)
                    CopyArray(source, copy, dimension + 1, index, copies);
                else
                    copy.SetValue(CloneObject(source.GetValue(index), copies), index);
            }
        }

        private static bool IsShared(Type type)
        {
            return type.IsPrimitive || type.IsEnum || type.IsPointer
                || type == typeof(string) || type == typeof(decimal) || type == typeof(DateTime)
                || type == typeof(TimeSpan) || type == typeof(DateTimeOffset) || type == typeof(Guid)
                || typeof(Delegate).IsAssignableFrom(type) || typeof(MemberInfo).IsAssignableFrom(type)
                || typeof(MarshalByRefObject).IsAssignableFrom(type)
                || typeof(System.Runtime.ConstrainedExecution.CriticalFinalizerObject).IsAssignableFrom(type)
                || typeof(Assembly).IsAssignableFrom(type) || typeof(Module).IsAssignableFrom(type)
                || type == typeof(Pointer)
                || typeof(System.Globalization.CultureInfo).IsAssignableFrom(type)
                || typeof(System.Text.Encoding).IsAssignableFrom(type);
        }

        private sealed class ReferenceComparer : IEqualityComparer<object>
        {
            public static readonly ReferenceComparer Instance = new ReferenceComparer();
            public new bool Equals(object x, object y) { return ReferenceEquals(x, y); }
            public int GetHashCode(object obj) { return RuntimeHelpers.GetHashCode(obj); }
        }
    }
}
