using System;
using System.Reflection;

namespace CommandLine
{
    /// <summary>
	/// Marks the method that supplies the help text.
	/// </summary>
	[AttributeUsage(AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
    public sealed class HelpOptionAttribute : BaseOptionAttribute
    {
        /// <summary>
        ///  Initialize a new instance of the <see cref="HelpOptionAttribute"/> class.
        /// </summary>
        public HelpOptionAttribute()
            : this(null, "help")
        {
        }
        /// <summary>
        ///  Initialize a new instance of the <see cref="HelpOptionAttribute"/> class.
        /// </summary>
        public HelpOptionAttribute(string shortName, string longName)
        {
            // Goes through the ShortName setter, which throws ArgumentException for more than one
            // character.
            this.ShortName = shortName;
            this.LongName = longName;
        }
        /// <summary>
        ///  Gets false value.
        /// </summary>
        public override bool Required
        {
            // The help option is never required. Setting Required throws, including from an
            // attribute declaration.
            get
            {
                return false;
            }
            set
            {
                throw new InvalidOperationException();
            }
        }
        /// <summary>
        /// The marked method must return string and take no parameters, otherwise
        /// MemberAccessException is thrown. text is set first so the out parameter is assigned on
        /// every path.
        /// </summary>
        internal static void InvokeMethod(object target, Pair<MethodInfo, HelpOptionAttribute> pair, out string text)
        {
            text = null;
            var method = pair.Left;
            if (!CheckMethodSignature(method)) throw new MemberAccessException();
            // An exception thrown inside the help method arrives wrapped in
            // TargetInvocationException.
            text = (string)method.Invoke(target, null);
        }
        private static bool CheckMethodSignature(MethodInfo value)
        {
            return value.ReturnType == typeof(string) && value.GetParameters().Length == 0;
        }
    }
}
