/*
 * Holds an easting and a northing, set through the constructor or the properties, and prints both
 * with labels from ToString.
 */
namespace MapSuiteProjection
{
	public class Gnomonic
	{
		private double _Northing;

		private double _Easting;

		public Gnomonic(double easting, double northing)
		{
			this.Northing = northing;
			this.Easting = easting;
		}

		public double Northing
		{
			get { return _Northing; }
			set { _Northing = value; }
		}

		public double Easting
		{
			get { return _Easting; }
			set { _Easting = value; }
		}

		public override string ToString()
		{
			string s = string.Format("Gnomonic: Easting {0} Northing: {1}", Easting, Northing);
			
			return s;
		}
	}

}
