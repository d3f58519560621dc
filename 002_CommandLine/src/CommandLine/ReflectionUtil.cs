using System;
using System.Collections.Generic;
using System.Reflection;

namespace CommandLine
{
    /// <summary>
    /// Finds the members of an options type that carry an attribute.
    /// </summary>
    internal static class ReflectionUtil
    {
        /// <summary>
        /// The first method of the target's type marked with TAttribute, paired with that
        /// attribute; null when there is none.
        /// </summary>
        public static Pair<MethodInfo, TAttribute> RetrieveMethod<TAttribute>(object target)
            where TAttribute : Attribute
        {
            foreach (var method in target.GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance))
            {
                var attribute = method.GetCustomAttribute<TAttribute>(true);
                if (attribute != null)
                {
                    return new Pair<MethodInfo, TAttribute>(method, attribute);
                }
            }
            return null;
        }

        /// <summary>
        /// The public fields of the target's type marked with TAttribute, each paired with that
        /// attribute.
        /// </summary>
        public static IEnumerable<Pair<FieldInfo, TAttribute>> RetrieveFields<TAttribute>(object target)
            where TAttribute : Attribute
        {
            foreach (var field in target.GetType().GetFields(BindingFlags.Public | BindingFlags.Instance))
            {
                var attribute = field.GetCustomAttribute<TAttribute>(true);
                if (attribute != null)
                {
                    yield return new Pair<FieldInfo, TAttribute>(field, attribute);
                }
            }
        }
    }
}
