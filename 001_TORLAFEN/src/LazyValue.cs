/*
 * Caches the result of a supplied function until Reset. A trait type decides which stored value
 * counts as "not computed": the double trait treats NaN that way, while the no-NaN trait treats
 * nothing that way.
 */
using System;

namespace TORLAFEN
{
    public class LazyValue<T,TLazyValueTypeTrait>
     where TLazyValueTypeTrait : LazyValueTypeTrait<T>, new()
    {
        /// <summary>
        /// One trait instance is shared by every LazyValue of the same closed generic type.
        /// </summary>
        static TLazyValueTypeTrait LazyValueTypeTrait = new TLazyValueTypeTrait();
        private bool _Calculated;
        private T _Value;
        MyFunc<T> Func;
        public readonly T NaN;

        public LazyValue(MyFunc<T> func, T NaN)
        {
            this.Func = func;
            this.NaN = NaN;
            Reset();
        }

        public T Value
        {
            get
            {
                // With the double trait, a function that returns NaN is called again on every
                // access.
                if(!_Calculated || LazyValueTypeTrait.IsNaN(_Value))
                {
                    _Value = Func();
                    _Calculated = true;
                }
                return _Value;
            }
        }

        public void Reset()
        {
            // With the no-NaN trait, the old value stays stored, but _Calculated being false still
            // forces a recompute.
            LazyValueTypeTrait.SetNaN(ref _Value);
            _Calculated = false;
        }

        /// <summary>
        /// Converting implicitly reads Value, which runs the function if needed.
        /// </summary>
        public static implicit operator T(LazyValue<T, TLazyValueTypeTrait> lazyValue)
        {
            return lazyValue.Value;
        }
    }

    public class LazyValueDoubleTrait : LazyValueTypeTrait<double>
    {
        public bool IsNaN(double value) { return double.IsNaN(value); }
        public void SetNaN(ref double value) { value = double.NaN; }
    }

    public class LazyValueDouble : LazyValue<double, LazyValueDoubleTrait>
    {
        public LazyValueDouble(MyFunc<double> func) : base(func, double.NaN) { }
    }

    public class LazyValueNoNanTrait<T> : LazyValueTypeTrait<T>
    {
        public bool IsNaN(T value) { return false; }
        public void SetNaN(ref T value) { }
    }

    public class LazyValue<T> : LazyValue<T, LazyValueNoNanTrait<T>>
    {
        public LazyValue(MyFunc<T> func) : base(func, default(T)) { }
    }

    public class LazyValueInt : LazyValue<int>
    {
        public LazyValueInt(MyFunc<int> func) : base(func) { }
    }

}
