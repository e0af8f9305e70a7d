/*
 * Wraps one public instance field of T with compiled get and set delegates from FieldCache<T> and
 * a predicate that tells whether a boxed value equals that field type's default; FieldList<T>
 * indexes these wrappers by field name.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace TORLAFEN
{
    public class FieldList<T> :
        Dictionary<String, Field<T>> { }

    public class Field<T>
    {
        public readonly Type FieldType;
        public readonly FieldInfo Info;
        public readonly String Name;
        public readonly Predicate<Object> IsDefault;
        private readonly SetterDelegate<T> m_Setter;
        private readonly GetterDelegate<T> m_Getter;

        public Field(FieldInfo info)
        {
            Info = info;
            FieldType = Info.FieldType;
            Name = Info.Name;
            m_Setter = FieldCache<T>.MakeSetter(info);
            m_Getter = FieldCache<T>.MakeGetter(info);
            IsDefault = GetIsDefault(FieldType);
        }

        public void SetValue(T obj, Object value)
        {
            m_Setter(obj, value);
        }

        public Object GetValue(T obj)
        {
            return m_Getter(obj);
        }

        /// <summary>
        /// The tests run in order, so any class type, including string, counts as default only when
        /// null. Enums are unboxed as Int32 and are default at 0, and DateTime is default at
        /// DateTime.MinValue. Any other value type, such as Int64, Decimal or a struct, gets a
        /// predicate that always returns false. The value passed in must be boxed as the field's
        /// own type, which is how GetValue returns it.
        /// </summary>
        public static Predicate<Object> GetIsDefault(Type type)
        {
            if (type.IsClass)
                return val => { return (val == null); };
            if (type == typeof(Int32))
                return val => { return (((Int32)val) == 0); };
            if (type == typeof(Double))
                return val => { return (((Double)val) == 0.0); };
            if (type == typeof(Single))
                return val => { return (((Single)val) == 0.0F); };
            if (type == typeof(Boolean))
                return val => { return (((Boolean)val) == false); };
            if (type.IsEnum)
                return val => { return (((Int32)val) == 0); };
            if (type == typeof(DateTime))
                return val => { return (((DateTime)val) == DateTime.MinValue); };
            return val => { return false; };
        }
    }
}
