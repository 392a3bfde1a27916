/*
 * Draws a graph as adjacent filled and outlined bars, clipped to the layout's graph area. paint
 * sorts the point list by X, using the class itself as the comparer. For each pair of neighbouring
 * points it then fills a rectangle that runs from the first point's X to the next point's X, and
 * between the Y axis zero line and the first point's Y value.
 */
using System;
using System.Drawing;
using System.Collections;

namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// Summary description for CBarGraph.
	/// </summary>
	public class CBarGraph:CGraph,IComparer
	{
		#region Fields
		Color m_borderColor = Color.Black;
		#endregion

		#region Constructors
		public CBarGraph()
		{
		}
		#endregion

		#region Methods
		public override void paint(Graphics a_graphics,CLayoutManager a_LayoutManager,bool a_bPreview)
		{
			a_graphics.SetClip(a_LayoutManager.graphRect);
			// The sort works in place, so m_points stays ordered by X afterwards. With n points,
			// n-1 bars are drawn, and the last point only marks the right edge of the final bar.
			m_points.Sort(this);
			Brush brush = new SolidBrush(m_color);
			Pen pen = new Pen(m_borderColor,a_LayoutManager.dist1.Y/4);
			
			for (int i = 0;i<m_points.Count-1;i++)
			{
				double a_fXValue = ((CGraphPoint)m_points[i]).X;
				double a_fXValue2 = ((CGraphPoint)m_points[i+1]).X;
				double a_fValue = ((CGraphPoint)m_points[i]).Y;
				float a_fValueX = a_LayoutManager.XAxe.convertValueXToScreenX(a_fXValue);
				// This value is a width, not a position: the next point's screen X minus the
				// rounded left edge of the bar.
				float a_fValueX2 = a_LayoutManager.XAxe.convertValueXToScreenX(a_fXValue2)-(float)Math.Round(a_fValueX);
				float a_fValueY = (float)Math.Round(m_YAxe.convertValueYToScreenY(0));
				
				float fTmp = m_YAxe.convertValueYToScreenY(a_fValue);	// Hoehe
				float a_fHeight = fTmp-a_fValueY;
				// A negative height means the bar lies on the other side of the zero line, so the
				// rectangle is flipped to keep its top at the smaller screen Y.
				if (a_fHeight<0)
				{
					a_fHeight = -a_fHeight;
					a_fValueY -= a_fHeight;
				}
				Rectangle rect = new Rectangle(
					(int)Math.Round(a_fValueX),
					(int)Math.Round(a_fValueY),
					(int)Math.Round(a_fValueX2),
					(int)Math.Round(a_fHeight));
				a_graphics.FillRectangle(brush,rect);
				a_graphics.DrawRectangle(pen,rect);
			}
			brush.Dispose();
			pen.Dispose();
			a_graphics.ResetClip();
		}

		public override Pen createPen(bool a_bPreview,CLayoutManager a_LayoutManager)
		{
			Pen pen = new Pen(m_color,a_LayoutManager.dist1.Y);
			return pen;
		}


		public int Compare(object x,object y)
		{
			CGraphPoint pointX = (CGraphPoint)x;
			double a_x1 = pointX.X;
			CGraphPoint pointY = (CGraphPoint)y;
			double a_x2 = pointY.X;
			return (a_x1.CompareTo(a_x2));
		}
		#endregion
	}
}
