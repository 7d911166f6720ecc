/*
 * Deep-copies object graphs by reflection and copies public properties between two objects.
 * DeepClone hands the root to a fresh GraphCloner. The cloner's map from each original to its copy
 * lives for that one call, so each object is copied once. Clone sorts every value by kind: shared
 * types are returned as they are, delegates are rebound, arrays are copied element by element,
 * Dictionary and HashSet are rebuilt, and any other object is memberwise-cloned and then has its
 * fields walked.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace ToolKit
{
    public static partial class extensions
    {
        /// <summary>
        /// A copy of the whole object graph: every object reached through fields (private ones and
        /// those of base classes included) is copied once, so shared references and cycles (a tree
        /// node and its Parent) stay shared and cyclic in the copy. Strings and other immutable
        /// values are kept. Objects that stand for an outside resource (MarshalByRefObject:
        /// connections, controls, images, streams) and reflection objects are shared, not copied.
        /// Event handlers are bound to the copies of their targets. Dictionaries and hash sets are
        /// filled again, so keys that are copied objects hash as the copies.
        /// </summary>
        public static T DeepClone<T>(this T obj)
        {
            // A new cloner per call, so copies from one DeepClone never leak into another.
            return (T)new GraphCloner().Clone(obj);
        }

        /// <summary>
        /// Copies the value of every public property that <paramref name="source"/>'s type can read
        /// and <paramref name="target"/> can write (indexers excepted) from one to the other.
        /// </summary>
        public static void CopyPropertiesTo<T>(this T source, T target)
        {
            if (source == null || target == null)
                return;
            foreach (PropertyInfo p in source.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public))
            {
                if (!p.CanRead || p.GetIndexParameters().Length > 0)
                    continue;
                // The target property must have the same name and exactly the same type. The
                // lookup uses the target's runtime type, which may differ from the source's.
                PropertyInfo t = target.GetType().GetProperty(p.Name, BindingFlags.Instance | BindingFlags.Public, null, p.PropertyType, Type.EmptyTypes, null);
                // GetSetMethod() returns only a public setter, so a property with a private setter
                // is skipped even when CanWrite is true.
                if (t == null || !t.CanWrite || t.GetSetMethod() == null)
                    continue;
                // The value itself is assigned, so a reference-typed property ends up pointing at
                // the same object in both.
                t.SetValue(target, p.GetValue(source, null), null);
            }
        }

        private sealed class GraphCloner
        {
            /// <summary>
            /// Keyed by identity, so two distinct objects that compare equal still get separate
            /// copies.
            /// </summary>
            private readonly Dictionary<object, object> copies = new Dictionary<object, object>(ReferenceComparer.Instance);
            /// <summary>
            /// MemberwiseClone is protected on object, so it is reached by reflection. It gives a
            /// shallow copy of any type without calling a constructor.
            /// </summary>
            private static readonly MethodInfo memberwiseClone = typeof(object).GetMethod("MemberwiseClone", BindingFlags.Instance | BindingFlags.NonPublic);

            public object Clone(object obj)
            {
                if (obj == null)
                    return null;
                Type type = obj.GetType();
                if (IsShared(type))
                    return obj;
                // An object already seen, for example through a Parent back-reference, resolves to
                // its existing copy. This is what keeps cycles and shared references intact.
                if (copies.TryGetValue(obj, out object done))
                    return done;

                if (obj is Delegate d)
                    return CloneDelegate(d);

                if (type.IsArray)
                {
                    Array source = (Array)obj;
                    Array copy = (Array)source.Clone();
                    // The array is registered before its elements are visited, so an element that
                    // refers back to the array gets this copy.
                    copies[obj] = copy;
                    // Elements of a shared type are already correct after the shallow Clone;
                    // object[] still recurses, because object is not shared.
                    if (!IsShared(type.GetElementType()))
                    {
                        int[] index = new int[source.Rank];
                        CopyElements(source, copy, 0, index);
                    }
                    return copy;
                }

                if (type.IsGenericType && (type.GetGenericTypeDefinition() == typeof(Dictionary<,>) || type.GetGenericTypeDefinition() == typeof(HashSet<>)))
                    return CloneHashed(obj, type);

                object clone = memberwiseClone.Invoke(obj, null);
                // Boxed value types are not registered, since nothing can point back to the same
                // box through a field.
                if (!type.IsValueType)
                    copies[obj] = clone;
                // On a boxed value type, SetValue writes into the box itself, so the fixed fields
                // survive the return.
                CloneFields(clone, type);
                return clone;
            }

            private void CopyElements(Array source, Array copy, int dimension, int[] index)
            {
                // Lower bounds are honoured. For a 2×3 array the indices run (0,0), (0,1), (0,2),
                // (1,0) and so on, the last dimension changing fastest.
                for (int i = source.GetLowerBound(dimension); i <= source.GetUpperBound(dimension); i++)
                {
                    index[dimension] = i;
                    if (dimension < source.Rank - 1)
                        CopyElements(source, copy, dimension + 1, index);
                    else
                        copy.SetValue(Clone(source.GetValue(index)), index);
                }
            }

            private void CloneFields(object clone, Type type)
            {
                // DeclaredOnly with the base-type walk reaches each private field of every base
                // class exactly once.
                for (Type t = type; t != null && t != typeof(object); t = t.BaseType)
                {
                    foreach (FieldInfo f in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                    {
                        if (f.FieldType.IsPrimitive || f.FieldType.IsEnum || f.FieldType.IsPointer || f.FieldType == typeof(string))
                            continue;
                        // After MemberwiseClone, the clone's fields still hold the original's
                        // references; each one is replaced by its copy.
                        object value = f.GetValue(clone);
                        if (value != null)
                            f.SetValue(clone, Clone(value));
                    }
                }
            }

            private object CloneHashed(object obj, Type type)
            {
                // The original comparer is passed to the new collection as it is, not copied.
                object comparer = type.GetProperty("Comparer").GetValue(obj, null);
                object clone = Activator.CreateInstance(type, BindingFlags.Instance | BindingFlags.Public, null, new[] { comparer }, null);
                // Registered before filling, so entries that refer back to the collection resolve
                // to this copy.
                copies[obj] = clone;
                if (obj is IDictionary dictionary)
                {
                    IDictionary target = (IDictionary)clone;
                    foreach (DictionaryEntry e in dictionary)
                        target.Add(Clone(e.Key), Clone(e.Value));
                }
                else
                {
                    MethodInfo add = type.GetMethod("Add");
                    foreach (object item in (IEnumerable)obj)
                        add.Invoke(clone, new[] { Clone(item) });
                }
                return clone;
            }

            private object CloneDelegate(Delegate d)
            {
                Delegate result = null;
                foreach (Delegate part in d.GetInvocationList())
                {
                    // A static method has no Target, so its copy is an unbound delegate on the
                    // same method.
                    object target = part.Target == null ? null : Clone(part.Target);
                    Delegate copy = target == null
                        ? Delegate.CreateDelegate(part.GetType(), part.Method)
                        : Delegate.CreateDelegate(part.GetType(), target, part.Method);
                    // Combine with a null first argument returns the copy itself, which starts the
                    // chain.
                    result = Delegate.Combine(result, copy);
                }
                copies[d] = result;
                return result;
            }

            private static bool IsShared(Type type)
            {
                // Immutable values, handles to outside resources, reflection objects, DBNull and
                // comparers are returned uncopied.
                return type.IsPrimitive || type.IsEnum || type.IsPointer
                    || type == typeof(string) || type == typeof(decimal) || type == typeof(DateTime)
                    || type == typeof(TimeSpan) || type == typeof(DateTimeOffset) || type == typeof(Guid)
                    || typeof(MarshalByRefObject).IsAssignableFrom(type)
                    || typeof(MemberInfo).IsAssignableFrom(type) || typeof(Assembly).IsAssignableFrom(type)
                    || typeof(Module).IsAssignableFrom(type)
                    || type == typeof(DBNull) || typeof(IEqualityComparer).IsAssignableFrom(type)
                    || (type.IsGenericType && type.GetInterfaces().Any(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IEqualityComparer<>)));
            }

            private sealed class ReferenceComparer : IEqualityComparer<object>
            {
                public static readonly ReferenceComparer Instance = new ReferenceComparer();
                /// <summary>
                /// Hides the static object.Equals(object, object) to satisfy the interface,
                /// comparing by identity only.
                /// </summary>
                public new bool Equals(object x, object y) => ReferenceEquals(x, y);
                /// <summary>
                /// RuntimeHelpers.GetHashCode ignores overridden GetHashCode, matching the identity
                /// test in Equals.
                /// </summary>
                public int GetHashCode(object obj) => RuntimeHelpers.GetHashCode(obj);
            }
        }
    }
}
