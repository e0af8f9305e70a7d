/*
 * Stores one optional extension per order (a trailing stop, volume-based stop, iceberg, or OSM
 * root/child link) on an order record, keeping the extension objects and a set of flat helper
 * fields in step. `BeforeWrite` flattens whichever extension object is set into `TypeName` and the
 * helper fields. `AfterLoad` does the reverse and rebuilds the matching object from those fields.
 * So `BeforeWrite` must run before the record is written and `AfterLoad` after it is read, or the
 * two forms drift apart. The `Tag` numbers give each protobuf-tagged member a fixed field number.
 * The helper fields and `TypeName` carry no tag.
 */
namespace TORLAFEN.Data
{
	using ProtoSharp.Core;

	public class TrailingStopData : ExtendedData
	{
		[Tag(10)]
		public double ReferencePrice;

		[Tag(11)]
		public double Delta;
	}

	public class VolumeBasedStopData : ExtendedData
	{
		[Tag(10)]
		public int TriggerVolume;
	}

	public class DummyExtendedData : ExtendedData
	{
	}

	public class OrderExtendedData : IDChildEntity
	{
		[Tag(10)]
		public int OrderID;

		//-----------------------
		// extended data attributes
		[Tag(100)]
		public OsmRootOrder OsmRoot;

		[Tag(101)]
		public OsmChildOrder OsmChild;

		[Tag(102)]
		public TrailingStopData TrailingStopData;

		[Tag(103)]
		public VolumeBasedStopData VolumeBasedStopData;

		[Tag(104)]
		public IcebergData IcebergData;

		public string TypeName = string.Empty; // ALWAYS re-calculated in BeforeWrite, for backward/forward compatibility

		// usage after Version 30
		public string OsmAlgoName = string.Empty; // order settings

		// usage after Version 30
		public string OsmAlgoParams = string.Empty; // order settings
		public int OsmRootID; // Link - externaly populated

		// usage after Version 40
		public int ShowVolume;
		public int VersionID { get { return ID; } }
		/// <summary>
		/// The copy is shallow: the clone and the original share the same nested extension objects,
		/// so changing `TrailingStopData.Delta` on one changes it on the other.
		/// </summary>
		public OrderExtendedData Clone()
		{
			return (OrderExtendedData)this.MemberwiseClone();
		}

		public bool IsOsmRoot { get { return OsmRoot != null; } }

		public bool IsOsmChild { get { return OsmChild != null; } }

		public bool IsTrailingStopData { get { return this.TrailingStopData != null; } }

		public bool IsVolumeBasedStopData { get { return this.VolumeBasedStopData != null; } }

		public bool IsIcebergData { get { return this.IcebergData != null; } }

		// helper data
		//--------------
		public double ReferencePrice;
		public double Delta;
		public int TriggerVolume;

		public override int ParentKey
		{
			get
			{
				return OrderID;
			}
		}

		/// <summary>
		/// Creates at most one nested object, chosen by `TypeName`. An empty or unrecognised name
		/// creates nothing. Extension objects that are already set are not cleared first.
		/// </summary>
		public void AfterLoad()
		{
			//allow only one single extentioed data for now
			if (string.IsNullOrEmpty(TypeName))
				return;
			if (TypeName == typeof(TrailingStopData).Name)
			{
				TrailingStopData = new TrailingStopData() { ReferencePrice = this.ReferencePrice, Delta = this.Delta };
			}
			else if (TypeName == typeof(VolumeBasedStopData).Name)
			{
				VolumeBasedStopData = new VolumeBasedStopData() { TriggerVolume = this.TriggerVolume };
			}
			else if (TypeName == typeof(IcebergData).Name)
			{
				IcebergData = new IcebergData() { DripQty = ShowVolume };
			}
			else if (TypeName == typeof(OsmChildOrder).Name)
			{
				OsmChild = new OsmChildOrder() { OsmRootID = OsmRootID };
			}
			else if (TypeName == typeof(OsmRootOrder).Name)
			{
				// `UnformatAlgoParams` parses the string that `FormatAlgoParams` produced in
				// `BeforeWrite`, so the two must stay inverse operations.
				OsmRoot = new OsmRootOrder()
				{
					AlgoName = this.OsmAlgoName,
					AlgoParams = OsmRootOrder.UnformatAlgoParams(this.OsmAlgoParams),
				};
			}
		}

		/// <summary>
		/// Only the first non-null extension is recorded, in this priority: trailing stop, volume
		/// stop, iceberg, OSM child, OSM root. With both `TrailingStopData` and `IcebergData` set,
		/// `TypeName` becomes "TrailingStopData" and `ShowVolume` is left untouched. With none set,
		/// `TypeName` is empty and the helper fields keep their previous values.
		/// </summary>
		public void BeforeWrite()
		{
			TypeName = string.Empty;
			if (IsTrailingStopData)
			{
				TypeName = typeof(TrailingStopData).Name;
				ReferencePrice = this.TrailingStopData.ReferencePrice;
				Delta = this.TrailingStopData.Delta;
			}
			else if (IsVolumeBasedStopData)
			{
				TypeName = typeof(VolumeBasedStopData).Name;
				TriggerVolume = this.VolumeBasedStopData.TriggerVolume;
			}
			else if (IsIcebergData)
			{
				TypeName = typeof(IcebergData).Name;
				ShowVolume = this.IcebergData.DripQty;
			}
			else if (IsOsmChild)
			{
				TypeName = typeof(OsmChildOrder).Name;
				OsmRootID = OsmChild.OsmRootID;
			}
			else if (IsOsmRoot)
			{
				TypeName = typeof(OsmRootOrder).Name;
				OsmAlgoName = OsmRoot.AlgoName;
				OsmAlgoParams = OsmRootOrder.FormatAlgoParams(OsmRoot.AlgoParams);
			}
		}
	}

	public class RoutedChildOrderLink
	{
		[Tag(1)]
		public int ParentID;

		[Tag(2)]
		public int ChildID;
	}
}
