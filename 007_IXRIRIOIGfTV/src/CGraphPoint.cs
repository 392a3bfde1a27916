/*
 * One data point with X, Y and a visibility flag. Both constructors set every field, but
 * default(CGraphPoint) leaves bVisible false.
 */
namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// Summary description for CGraphPoint.
	/// </summary>
	public struct CGraphPoint
	{
		public double X;
		public double Y;
		public bool   bVisible;

		public override string ToString()
		{
			return X.ToString()+"/"+Y.ToString();
		}

		public CGraphPoint(double a_X,double a_Y)
		{
			X = a_X;
			Y = a_Y;
			bVisible = true;
		}

		public CGraphPoint(double a_X,double a_Y,bool a_bVisible)
		{
			X = a_X;
			Y = a_Y;
			bVisible = a_bVisible;
		}
	}
}
