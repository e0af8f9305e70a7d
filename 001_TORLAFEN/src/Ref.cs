/*
 * Generic delegates returning TResult from zero, one or two arguments.
 */
using System.Reflection.Emit;

namespace TORLAFEN
{
    public delegate TResult MyFunc<TResult>();
    public delegate TResult MyFunc<T, TResult>(T arg);
    public delegate TResult MyFunc<T, T1, TResult>(T arg, T1 arg1);
}
