/*
 * Offers generic wrappers around System.Enum that return T directly, without casts at each call
 * site.
 */
using System;

namespace TORLAFEN
{
  public static class Enum<T>
  {
    public static T[] GetValues()
    {
      return (T[])(object)Enum.GetValues(typeof(T));
    }

    public static T Parse(string val)
    {
      return (T)Enum.Parse(typeof(T), val);
    }

    public static T ParseNoCase(string val)
    {
      return (T)Enum.Parse(typeof(T), val, true);
    }

    /// <summary>
    /// Compares the text against each value's name in a linear scan, so numeric strings never
    /// match.
    /// </summary>
    public static bool TryParse(string val, bool ignorecase, out T result)
    {
      foreach (T item in Enum<T>.GetValues())
      {
        if (String.Compare(val, item.ToString(), ignorecase) == 0)
        {
          result = item;
          return true;
        }
      }
      result = default(T);
      return false;
    }

    /// <summary>
    /// Any parse failure, including null or unknown text, returns default(T).
    /// </summary>
    public static T ParseDefault(string val)
    {
      try
      {
        return (T)Enum.Parse(typeof(T), val, true);
      }
      catch
      {
        return default(T);
      }
    }

    public static T GetMaxValue()
    {
      int maxVal = int.MinValue;
      foreach (T item in Enum<T>.GetValues())
      {
        // Casting through object to int only works for int-backed enums. For values 1, 5 and 3 the
        // result is 5, and an enum with no values gives int.MinValue.
        int val = (int)(object)item;
        if (maxVal < val)
          maxVal = val;
      }
      return (T)(object)maxVal;
    }
  }
}
