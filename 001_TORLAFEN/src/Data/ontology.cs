/*
 * Data contract types for ProtoSharp serialization, where Tag attributes give each field its wire
 * number. Most classes are empty NamedEntity subclasses that only give each kind of named item its
 * own type. Route adds contract kinds and a provider id, plus an import helper that fills
 * ContractKinds from CSV text.
 */
using System;
using System.Collections.Generic;
using ProtoSharp.Core;
using Object = ProtoSharp.Core.Object;
using TORLAFEN.CommLib;

namespace TORLAFEN.Data {
  public abstract class ExtendedData {
    /// <summary>
    /// Shallow copy: reference fields stay shared with the original.
    /// </summary>
    public virtual ExtendedData Clone ( ) { return (ExtendedData)MemberwiseClone(); }
  }

  public abstract class IDChildEntity : ChildEntity<int> { }

  public abstract class IDChildEntityEx : ChildEntityEx<int> { }

  public abstract class NameChildEntity : ChildEntity<string> { }

  public class RootABOrder : IDEntity {
    [Tag(2)]
    public AllocationRule Rule;
    [Tag(3)]
    public string Name;
  }

  public class Currency : NamedEntity { }

  public class Exchange : NamedEntity { }

  public class ContractGroup : NamedEntity { }

  public class Channel : NamedEntity { }

  public class PitGroup : NamedEntity { }

  public class ClearingHouse : NamedEntity { }

  public class Category : NamedEntity { }

  public class Route : NamedEntity {
    [Tag ( 100 )]
    public List<ContractKind> ContractKinds;
    [Tag ( 101 )]
    public int ProviderID;

    #region CSV to pb for import
    public string Kinds;
    /// <summary>
    /// Splits Kinds on comma, space or semicolon, skipping empties, so "A, B;;C" yields A, B and C;
    /// unknown names are logged with the route Name and skipped.
    /// </summary>
    public void ParseKinds ( ) {
      ContractKinds = new List<ContractKind> ( );
      foreach ( var kind in Kinds.Split ( new [] { ',', ' ', ';' }, StringSplitOptions.RemoveEmptyEntries ) ) {
        try { ContractKinds.Add ( Enum<ContractKind>.Parse ( kind ) ); }
        catch { Log.WriteLine ( Severity.Err, "Wrong contract kind in route: {0} {1}", Name, kind ); }
      }
      // Cleared after import, so Kinds must be set again before another call.
      Kinds = null;
    }
    #endregion
  }
}
