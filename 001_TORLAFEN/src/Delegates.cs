/*
 * Delegates to create a T and get or set an object value on it, plus a NaN test-and-set interface.
 */
using System;

namespace TORLAFEN
{
    public delegate T CreatorDelegate<T>();
    public delegate object GetterDelegate<T>(T obj);
    public interface LazyValueTypeTrait<T>
    {
        Boolean IsNaN(T value);
        void SetNaN(ref T value);
    }
    public delegate void SetterDelegate<T>(T obj, object value);
}
