/*
 * Computes greatest common divisors with Euclid's remainder loop, either for two numbers or folded
 * across a list.
 */
namespace TORLAFEN
{
    static public class MathExt
    {
        public static int GCD(int a, int b)
        {
            if(a == b)
                return a;
            
            int r = 0;
            // Puts the larger value first. For GCD(12, 18) that gives 18 and 12, then remainders 6
            // and 0, so the result is 6.
            if(a < b)
            {
                int temp = a;
                a = b;
                b = temp;
            }
            // A zero divisor returns the other value, so GCD(7, 0) is 7.
            if(b == 0)
                return a;
            do
            {
                r = a % b;
                a = b;
                b = r;
            }
            while(r > 0);
            return a;
        }

        public static int GCD(params int[] values)
        {
            // Requires at least one value, because values[0] is read unconditionally.
            int r = values[0];
            for(int i = 1; i < values.Length; ++i)
            {
                r = GCD(r, values[i]);
            }
            return r;
        }


    }
}
