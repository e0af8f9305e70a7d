// Replacement of ProtoSharp.Core, which no package registry serves. It holds only the members the
// library calls and hands the reading and writing on to protobuf-net: each public field that carries
// a Tag (inherited ones too) is mapped by name into a RuntimeTypeModel.
using System;
using System.IO;
using System.Reflection;
using ProtoBuf.Meta;

namespace ProtoSharp.Core
{
    [AttributeUsage(AttributeTargets.Field)]
    public class TagAttribute : Attribute
    {
        public readonly int Number;
        public TagAttribute(int number) { Number = number; }
    }

    public class Object { }

    static class Model
    {
        static readonly RuntimeTypeModel model = Create();

        static RuntimeTypeModel Create()
        {
            var m = RuntimeTypeModel.Create();
            m.IncludeDateTimeKind = true;
            return m;
        }

        public static RuntimeTypeModel For(Type type)
        {
            lock (model) Add(type);
            return model;
        }

        // Adds a type with its tagged fields, then the types of those fields and their list elements.
        static void Add(Type type)
        {
            if (type.IsArray) { Add(type.GetElementType()); return; }
            if (type.IsGenericType) { foreach (var arg in type.GetGenericArguments()) Add(arg); return; }
            if (!type.IsClass || type == typeof(string) || model.IsDefined(type)) return;
            var meta = model.Add(type, false);
            foreach (var field in type.GetFields(BindingFlags.Public | BindingFlags.Instance))
            {
                var tag = field.GetCustomAttribute<TagAttribute>();
                if (tag == null) continue;
                meta.Add(tag.Number, field.Name);
                Add(field.FieldType);
            }
        }
    }

    public class MessageWriter
    {
        internal readonly Stream Stream;
        public MessageWriter(Stream stream) { Stream = stream; }

        public static byte[] Write<T>(T item)
        {
            var ms = new MemoryStream();
            Serializer.Serialize(new MessageWriter(ms), item);
            return ms.ToArray();
        }
    }

    public static class Serializer
    {
        public static void Serialize<T>(MessageWriter writer, T item)
        {
            Model.For(item.GetType()).Serialize(writer.Stream, item);
        }
    }

    public static class MessageReader
    {
        public static T Read<T>(byte[] src) where T : class, new()
        {
            return Read(src, new T());
        }

        public static T Read<T>(byte[] src, T item)
        {
            return Model.For(typeof(T)).Deserialize<T>(new MemoryStream(src), item);
        }
    }
}
