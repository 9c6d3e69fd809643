using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Media3D;
using CdRtUiAttributes.PropertyGrid;

namespace BelviRen
{
	[Serializable()]
	public class PersistentLabelProperties : IComparable<PersistentLabelProperties>
	{

//need to call this after assigning any changed property value


		public event EventHandler<EventArgs> Updated;

        void InvokeUpdated()
        {
            if (Updated!=null)
                Updated(this,null);
            return;
        }



		string _Comments;
		public string Comments
		{
			get { return _Comments; }
			set { _Comments = value; InvokeUpdated(); }
		}

		double _OffsetDx;
		public double OffsetDx
		{
			get { return _OffsetDx; }
			set { _OffsetDx = value; InvokeUpdated(); }
		}

		double _OffsetDy;
		public double OffsetDy
		{
			get { return _OffsetDy; }
			set { _OffsetDy = value; InvokeUpdated(); }
		}

		double _AnchorX;
		public double AnchorX
		{
			get { return _AnchorX; }
			set { _AnchorX = value; InvokeUpdated(); }
		}

		double _AnchorY;
		public double AnchorY
		{
			get { return _AnchorY; }
			set { _AnchorY = value; InvokeUpdated(); }
		}

		bool OverrideApplyOffsetScale = false;
		bool ApplyOffsetScaleOverrideValue = false;
		public void SetApplyOffsetScaleOverride(bool Override, bool value)
		{
			// Passing false for Override makes ApplyOffsetScaleRequired compare with the default
			// offset again, whatever value is given.
			OverrideApplyOffsetScale = Override;
			ApplyOffsetScaleOverrideValue = value;
			InvokeUpdated();
		}

		string _DefaultOffsetPropertyName = string.Empty;
		/// <summary>
		/// Gets or sets default offset property name; assignment invokes the updated event
		/// </summary>
		string DefaultOffsetPropertyName
		{
			get { return _DefaultOffsetPropertyName; }
			set
			{
				_DefaultOffsetPropertyName = value;
				InvokeUpdated();
			}
		}

		/// <summary>
		/// Sets default offset property and preserves its current value into the offset parameters
		/// </summary>
		/// <param name="propName"></param>

		public void SetDefaultOffsetProperty(string propName)
		{
			// The name is stored before the lookup, so if the cast below throws, the name stays
			// changed while the offsets keep their old values.
			DefaultOffsetPropertyName = propName;
			// This throws if propName is not a setting or the setting is not a Vector.
			Vector vec = (Vector) BelviRen.Properties.Settings.Default[propName];
			OffsetDx = vec.X;
			OffsetDy = vec.Y;
			// Updated fires once for each setter above and once more here.
			InvokeUpdated();
		}

		public Vector GetDefaultOffsetVector()
		{
			Vector ret;
			try
			{
				// A blank name gives a zero vector, and so does any failed lookup or cast, so
				// callers cannot tell the two apart.
				ret = DefaultOffsetPropertyName.Trim() == string.Empty ? default(Vector) : (Vector)BelviRen.Properties.Settings.Default[DefaultOffsetPropertyName];
			}
			catch
			{
				ret = default(Vector);
			}
			return ret;
		}

		public bool ApplyOffsetScaleRequired()
		{
			bool ret = false;
			if (OverrideApplyOffsetScale)
				ret = ApplyOffsetScaleOverrideValue;
			else
			{
				try
				{
					if (DefaultOffsetPropertyName.Trim() != string.Empty)
					{
						Vector vec = (Vector)BelviRen.Properties.Settings.Default[DefaultOffsetPropertyName];
						// Equality is exact on both X and Y, so a default offset of (0.5, 0.25)
						// matches only an offset of exactly (0.5, 0.25). An active override from
						// SetApplyOffsetScaleOverride takes precedence over this comparison.
						ret = GetOffsetVector() == vec;
					}
				}
				catch (Exception) { }
			}
			return ret;
		}

		bool _IncludeLeader;
		public bool IncludeLeader
		{
			get { return _IncludeLeader; }
			set { _IncludeLeader = value; InvokeUpdated(); }
		}

		double _TextHeight;
		public double TextHeight
		{
			get { return _TextHeight; }
			set { _TextHeight = value; InvokeUpdated(); }
		}

		int _SrcGeomId;
		[CdRtUiAttributes.PropertyGrid.ReadOnlyAttribute()]
		public int SrcGeomId
		{
			get { return _SrcGeomId; }
			set { _SrcGeomId = value; InvokeUpdated(); }
		}

		int _SrcElementId;
		[CdRtUiAttributes.PropertyGrid.ReadOnlyAttribute()]
		public int SrcElementId
		{
			get { return _SrcElementId; }
			set { _SrcElementId = value; InvokeUpdated(); }
		}

		public enum SrcElementTypeEnum
		{
			undefined,
			point,
			link,
			shape,
			pureLogical,
			note
		}

		SrcElementTypeEnum _SrcElementType;
		[CdRtUiAttributes.PropertyGrid.ReadOnlyAttribute()]
		public SrcElementTypeEnum SrcElementType
		{
			get { return _SrcElementType; }
			set { _SrcElementType = value; InvokeUpdated(); }
		}

		private Point MyAttachmentPoint = new Point();

		public Point GetAttachmentPoint()
		{
			return MyAttachmentPoint;
		}

		public void SetAttachmentPoint(Point pnt)
		{
			MyAttachmentPoint = pnt;
			InvokeUpdated();
		}

		public Vector GetOffsetVector()
		{
			return new Vector(OffsetDx, OffsetDy);
		}

		System.Windows.Media.Color _TextColor;
		[CdRtUiAttributes.PropertyGrid.IsColor]
		public System.Windows.Media.Color TextColor
		{
			get { return _TextColor; }
			set { _TextColor = value; InvokeUpdated(); }
		}

		System.Windows.Media.Color _LeaderColor;
		[CdRtUiAttributes.PropertyGrid.IsColor]
		public System.Windows.Media.Color LeaderColor
		{
			get { return _LeaderColor; }
			set { _LeaderColor = value; InvokeUpdated(); }
		}

		/// <summary>
		/// The following method returns the textcolor unless the source element is selected in which case it returns a colour appropriate for an element so selected
		/// </summary>
		/// <param name="SrcElemIsSelected"></param>
		/// <returns></returns>
		public System.Windows.Media.Color GetTextColor(bool SrcElemIsSelected)
		{
			// While the element is selected, the selection colour replaces both the text and
			// leader colours.
			return !SrcElemIsSelected ? _TextColor : _SelectedColor;
		}

		/// <summary>
		/// The following method returns the leadercolour unless the source element is selected in which case it returns a colour appropriate for an element so selected
		/// </summary>
		/// <param name="SrcElemIsSelected"></param>
		/// <returns></returns>
		public System.Windows.Media.Color GetLeaderColor(bool SrcElemIsSelected)
		{
			return !SrcElemIsSelected ? _LeaderColor : _SelectedColor;
		}

		System.Windows.Media.Color _SelectedColor;
		[CdRtUiAttributes.PropertyGrid.IsColor]
		public System.Windows.Media.Color SelectedColor
		{
			get { return _SelectedColor; }
			set { _SelectedColor = value; InvokeUpdated(); }
		}

		string _LabelText;
		/// <summary>
		/// Label text - update of this property invokes the event
		/// </summary>
		[CdRtUiAttributes.PropertyGrid.IgnoreAttribute()]
		public string LabelText
		{
			get { return _LabelText; }
			set { _LabelText = value; InvokeUpdated(); }
		}

		public PersistentLabelProperties() : base()
		{
			Comments = string.Empty;
			OffsetDx = 0;
			OffsetDy = 0;
			DefaultOffsetPropertyName = string.Empty;
			IncludeLeader = false;
			// The height is read from settings once, so later changes to the setting do not reach
			// existing labels.
			TextHeight = BelviRen.Properties.Settings.Default.LabelHeight;
			SrcGeomId = -1;
			SrcElementId = -1;
			SrcElementType = SrcElementTypeEnum.undefined;
			TextColor = System.Windows.Media.Colors.White;
			LeaderColor = System.Windows.Media.Colors.White;
			_SelectedColor = BelviRen.Properties.Settings.Default.IsSelectedBrush.Color;
		}

		/// <summary>
		/// Returns a negative value if this instance precedes argument row, a positive value if this instance follows argument row, else 0, ordered by SrcElementId
		/// </summary>
		/// <param name="other"></param>
		/// <returns></returns>
		public int CompareTo(PersistentLabelProperties other)
		{
			// Labels are ordered only by source element, so labels on the same element compare
			// equal. A null argument throws. An unset id of -1 sorts before any non-negative id.
			return SrcElementId.CompareTo(other.SrcElementId);
		}
	} // end of class PersistentLabelProperties
} // end of namespace BelviRen
