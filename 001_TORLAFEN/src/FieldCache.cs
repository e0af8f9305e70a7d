/*
 * Builds a factory for T once per T in static initializers, plus a name-keyed FieldList of T's
 * public instance fields. Each field is backed by getter and setter delegates emitted as
 * DynamicMethod IL, so an access doesn't go through FieldInfo reflection calls. Field<T>'s
 * constructor calls back into MakeSetter and MakeGetter while Fields is being built. Every
 * DynamicMethod is attached to T with visibility checks skipped.
 */
using System;
using System.Reflection;
using System.Reflection.Emit;

namespace TORLAFEN
{
    public static class FieldCache<T>
    {
        /// <summary>
        /// Static initializers run in textual order, so Creator is built before Fields.
        /// </summary>
        public static CreatorDelegate<T> Creator =
            FieldCache<T>.MakeCreator();
        public static FieldList<T> Fields = GetFields();

        static FieldList<T> GetFields()
        {
            FieldList<T> fields = new FieldList<T>();
            Type type = typeof(T);
            // Only public instance fields are listed; properties and static or non-public fields
            // are left out.
            FieldInfo[] infos =
                type.GetFields(BindingFlags.Instance |
                               BindingFlags.Public);
            foreach (FieldInfo info in infos)
            {
                fields.Add(info.Name,
                           new Field<T>(info));
            }
            return fields;
        }

        public static CreatorDelegate<T>
            MakeCreator()
        {
            Type type = typeof(T);
            ConstructorInfo constructor =
                type.GetConstructor(Type.EmptyTypes);
            // GetConstructor with Type.EmptyTypes finds only a public parameterless constructor.
            // Without one, creation falls back to Activator.CreateInstance<T>, which for a value
            // type returns its zeroed default.
            if (constructor == null)
                return () => { return Activator.CreateInstance<T>(); };
            DynamicMethod create = new DynamicMethod(
                String.Format("DynamicCreate{0}", type.Name),
                type,
                null,
                type,
                true);
            ILGenerator generator =
                create.GetILGenerator();
            // The emitted body is just newobj on that constructor followed by ret, the same as
            // "new T()".
            generator.Emit(
                OpCodes.Newobj,
                constructor);
            generator.Emit(OpCodes.Ret);
            return (CreatorDelegate<T>)
                create.CreateDelegate(
                    typeof(CreatorDelegate<T>));
        }

        public static SetterDelegate<T>
            MakeSetter(FieldInfo fi)
        {
            Type type = typeof(T);
            DynamicMethod setter = new DynamicMethod(
                String.Format("DynamicSet{0}", fi.Name),
                null,
                new Type[] { typeof(T), typeof(Object) },
                type,
                true);
            ILGenerator generator =
                setter.GetILGenerator();
            generator.Emit(
                OpCodes.Ldarg_0);
            generator.Emit(
                OpCodes.Ldarg_1);
            // The Object argument is converted to the field type before stfld, with unbox.any for
            // value types and castclass for references, so a value of the wrong type makes the
            // setter throw when it is called.
            if (fi.FieldType.IsValueType)
                generator.Emit(OpCodes.Unbox_Any,
                               fi.FieldType);
            else
                generator.Emit(OpCodes.Castclass,
                               fi.FieldType);
            generator.Emit(
                OpCodes.Stfld,
                fi);
            generator.Emit(OpCodes.Ret);
            return (SetterDelegate<T>)
                setter.CreateDelegate(
                    typeof(SetterDelegate<T>));
        }

        public static GetterDelegate<T>
            MakeGetter(FieldInfo fi)
        {
            Type type = typeof(T);
            DynamicMethod getter = new DynamicMethod(
                String.Format("DynamicGet{0}", fi.Name),
                typeof(Object),
                new Type[] { typeof(T) },
                type,
                true);
            ILGenerator generator =
                getter.GetILGenerator();
            generator.Emit(OpCodes.Ldarg_0);
            generator.Emit(OpCodes.Ldfld,
                           fi);
            // Value-type field values are boxed so every getter returns Object; reference values
            // pass through as they are.
            if (fi.FieldType.IsValueType)
                generator.Emit(OpCodes.Box,
                               fi.FieldType);
            generator.Emit(OpCodes.Ret);
            return (GetterDelegate<T>)
                getter.CreateDelegate(
                    typeof(GetterDelegate<T>));
        }
    }
}
