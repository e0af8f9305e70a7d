/*
 * Holds an immutable pair that orders by Left and then by Right, with equality defined as
 * comparing equal.
 */
using System;
using System.Collections.Generic;

namespace TORLAFEN
{
  public class Pair<T, U>: IComparable<Pair<T, U>>, IEquatable<Pair<T, U>>
  {
    public readonly T Left;
    public readonly U Right;

    public Pair(T left, U right)
    {
      Left = left;
      Right = right;
    }

    public int CompareTo(Pair<T, U> other)
    {
      // Right is consulted only when the Left values tie.
      int cmp = Comparer<T>.Default.Compare(Left, other.Left);
      if (cmp == 0)
        cmp = Comparer<U>.Default.Compare(Right, other.Right);
      return cmp;
    }

    public bool Equals(Pair<T, U> other)
    {
      return other != null && this.CompareTo(other) == 0;
    }

    public override int GetHashCode()
    {
      // XOR makes swapped pairs hash alike, so <1,2> and <2,1> share a hash code.
      return Left.GetHashCode() ^ Right.GetHashCode();
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as Pair<T, U>);
    }

    public override string ToString()
    {
      return string.Format("<{0},{1}>", Left, Right);
    }
  }

  public class intPair : Pair<int, int>, IComparable<intPair>, IEquatable<intPair>
  {
      /// <summary>
      /// The typed overloads forward to the base, so ordering and equality behave exactly as they
      /// do for Pair&lt;int,int&gt;.
      /// </summary>
      public intPair(int left, int right): base(left, right) { }

      public int CompareTo(intPair other)
      {
          return base.CompareTo(other);
      }

      public bool Equals(intPair other)
      {
          return base.Equals(other);
      }
  }
}
