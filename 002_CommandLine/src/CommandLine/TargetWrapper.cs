/*
 * Finds the options object's first public List<string> field marked [ValueList] and appends free
 * values to it, creating the list when the field holds null and refusing values past
 * MaximumElements.
 */
using System.Collections.Generic;
using System.Reflection;

namespace CommandLine
{
    /// <summary>
    /// The options object's [ValueList] list that takes the free values.
    /// </summary>
    internal sealed class TargetWrapper
    {
        private readonly object _target;
        private readonly FieldInfo _field;
        private readonly ValueListAttribute _attribute;

        public TargetWrapper(object target)
        {
            _target = target;
            foreach (var valueList in ReflectionUtil.RetrieveFields<ValueListAttribute>(target))
            {
                // Marked fields of other types are skipped, so IsValueListDefined stays false when
                // none is a List<string>.
                if (valueList.Left.FieldType == typeof(List<string>))
                {
                    _field = valueList.Left;
                    _attribute = valueList.Right;
                    break;
                }
            }
        }

        public bool IsValueListDefined
        {
            get { return _field != null; }
        }

        /// <summary>
        /// Adds the value to the list; false once MaximumElements would be passed.
        /// </summary>
        public bool AddValueItemIfAllowed(string value)
        {
            // With no matching field, _field is null, so callers check IsValueListDefined first.
            var list = (List<string>)_field.GetValue(_target);
            if (list == null)
            {
                list = new List<string>();
                _field.SetValue(_target, list);
            }
            // With MaximumElements 2, a third value finds Count 2 and is refused; -1 skips the
            // check.
            if (_attribute.MaximumElements >= 0 && list.Count >= _attribute.MaximumElements)
            {
                return false;
            }
            list.Add(value);
            return true;
        }
    }
}
