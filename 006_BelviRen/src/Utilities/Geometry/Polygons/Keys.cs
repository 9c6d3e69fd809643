/*
 * Hashable grid keys over one, two or three doubles. KeyDouble1 and KeyDouble2 keep the raw values
 * for Item but compare and hash on values snapped with MathUtils.ClosestHigherFactor. Inputs that
 * snap to the same factor of gridWidth therefore share a key. KeyDouble3 keeps raw values only and
 * relies on default struct equality.
 */
namespace BelviRen.Utilities.Geometry.Polygons
{
	public struct KeyDouble1 : IGridKey, INTuple<double>
	{
		private double d0;
    private double d0chf;

		public byte Dimension()
		{
			return 1;
		}

		/// <summary>
		/// Any index other than 0 returns NaN rather than throwing.
		/// </summary>
		public double Item( int i )
		{
			if( i == 0 )
			{
				return d0;
			}
			return double.NaN;
		}

		public KeyDouble1( double d0, double gridWidth = 1 )
		{
			this.d0 = d0;
			this.d0chf = MathUtils.ClosestHigherFactor( d0, gridWidth );
		}

		public override bool Equals( object obj )
		{
			// A null or differently typed argument makes this unboxing cast throw; two keys are
			// equal when their snapped values are fuzzily equal, whatever their raw values.
			KeyDouble1 inkey = ( KeyDouble1 )obj;
			return MathUtils.FuzzyEquals( this.d0chf, inkey.d0chf );
		}

		public override int GetHashCode()
		{
			int hash = 17;
			hash = hash * 23 + d0chf.GetHashCode();
			return hash;
		}

		/// <summary>
		/// d is first mapped with MathUtils.LLCoordinate and then snapped again in the constructor,
		/// so the key's Item(0) is the LLCoordinate value, not d.
		/// </summary>
		public static KeyDouble1 ComputeKey( double d, double gridWidth )
		{
      double llx = MathUtils.LLCoordinate( d, gridWidth );
      return new KeyDouble1( llx, gridWidth );
    }
	}


	public struct KeyDouble2 : IGridKey, INTuple<double>
	{
		private double d0;
		private double d1;
    private double d0chf;
    private double d1chf;

		public byte Dimension()
		{
			return 2;
		}

		public double Item( int i )
		{
			switch( i )
			{
				case 1:
					return d1;
				case 0:
					return d0;
				default:
					return double.NaN;
			}
		}

		/// <summary>
		/// Each axis is snapped independently with the same gridWidth, which defaults to 1.
		/// </summary>
		public KeyDouble2( double d0, double d1, double gridWidth = 1 )
		{
			this.d0 = d0;
			this.d1 = d1;
			this.d0chf = MathUtils.ClosestHigherFactor( d0, gridWidth );
			this.d1chf = MathUtils.ClosestHigherFactor( d1, gridWidth );
		}

		public override bool Equals( object obj )
		{
			KeyDouble2 inkey = ( KeyDouble2 )obj;
			return MathUtils.FuzzyEquals( this.d0chf, inkey.d0chf )
				  && MathUtils.FuzzyEquals( this.d1chf, inkey.d1chf );
		}

		public override int GetHashCode()
		{
			int hash = 17;
			hash = hash * 23 + d0chf.GetHashCode();
			hash = hash * 23 + d1chf.GetHashCode();
			return hash;
		}
	}


	struct KeyDouble3 : IGridKey, INTuple<double>
	{
		public double D0 { get; set; }
		public double D1 { get; set; }
		public double D2 { get; set; }


		public byte Dimension()
		{
			return 3;
		}

		public double Item( int i )
		{
			switch( i )
			{
				case 2:
					return D2;
				case 1:
					return D1;
				case 0:
					return D0;
				default:
					return double.NaN;
			}
		}


		/// <summary>
		/// The this() call zero-initialises the struct so its auto-properties can be assigned here;
		/// parameters d1, d2 and d3 fill D0, D1 and D2.
		/// </summary>
		public KeyDouble3( double d1, double d2, double d3 )
			: this()
		{
			D0 = d1;
			D1 = d2;
			D2 = d3;
		}
	}
}
