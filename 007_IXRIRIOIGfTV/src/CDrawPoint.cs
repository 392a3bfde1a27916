/*
 * Draws a single marker symbol in one color, centered on a screen position and sized by the layout
 * manager's drawPointSize. The PointF overload only forwards to the float overload.
 */
using System;
using System.Drawing;

namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// Diese Klasse zeichnet die Spezialpunkte ein,
	/// was die Definition und Zeichnung abstrahiert;
	/// Punkte und Linien haben einen Farbwert,
	/// reine Punkte haben desweiteren einen DrawModus
	/// jedoch keine Punktedicke, da die Veraenderung 
	/// marginal waere
	/// Diese Zeichenroutinen zeichnen in den Canvas
	/// </summary>
	public class CDrawPoint
	{
		#region Constructors
		public CDrawPoint()
		{
		}
		#endregion

		#region public
		/// <summary>
		/// Each shape spans drawPointSize around (a_fX, a_fY), from minus half to plus half on each
		/// axis. For example, a size of 12x12 at (50,40) covers (44,34) to (56,46). The brush and
		/// pen are created on every call and disposed after the switch.
		/// </summary>
		static public void drawPoint(Graphics a_graphics,float a_fX,float a_fY,CLayoutManager a_layoutManager,Color a_color,TDrawPointStyles a_drawPointStyle)
		{
			Brush brush = new SolidBrush(a_color);
			// The pen width is a sixth of the marker width, and only the Cross style uses the pen.
			Pen pen = new Pen(a_color,a_layoutManager.drawPointSize.X/6);
			switch(a_drawPointStyle)
			{
				case TDrawPointStyles.Circle:
					a_graphics.FillEllipse(brush,a_fX-a_layoutManager.drawPointSize.X/2,a_fY-a_layoutManager.drawPointSize.Y/2,a_layoutManager.drawPointSize.X,a_layoutManager.drawPointSize.Y);
					break;
				case TDrawPointStyles.Cross:
					a_graphics.DrawLine(pen,a_fX-a_layoutManager.drawPointSize.X/2,a_fY-a_layoutManager.drawPointSize.Y/2,a_fX+a_layoutManager.drawPointSize.X/2,a_fY+a_layoutManager.drawPointSize.Y/2);
					a_graphics.DrawLine(pen,a_fX+a_layoutManager.drawPointSize.X/2,a_fY-a_layoutManager.drawPointSize.Y/2,a_fX-a_layoutManager.drawPointSize.X/2,a_fY+a_layoutManager.drawPointSize.Y/2);
					break;
				case TDrawPointStyles.Square:
					a_graphics.FillRectangle(brush,a_fX-a_layoutManager.drawPointSize.X/2,a_fY-a_layoutManager.drawPointSize.Y/2,a_layoutManager.drawPointSize.X,a_layoutManager.drawPointSize.Y);
					break;
				// The apex sits at the smaller screen Y, so the triangle points upwards on screen,
				// with its base along the lower edge.
				case TDrawPointStyles.Triangle:
					PointF[] points = new PointF[3];
					points[0] = new PointF(a_fX-a_layoutManager.drawPointSize.X/2,a_fY+a_layoutManager.drawPointSize.Y/2);
					points[1] = new PointF(a_fX+a_layoutManager.drawPointSize.X/2,a_fY+a_layoutManager.drawPointSize.Y/2);
					points[2] = new PointF(a_fX,a_fY-a_layoutManager.drawPointSize.Y/2);

					a_graphics.FillPolygon(brush,points);
					break;
				// None draws nothing, and any style value not listed here throws.
				case TDrawPointStyles.None:
					break;
				default:
					throw new Exception("Unbekannter DrawPointStyle");
			}
			pen.Dispose();
			brush.Dispose();

		}
		static public void drawPoint(Graphics a_graphics,PointF a_position,CLayoutManager a_layoutManager,Color a_color,TDrawPointStyles a_drawPointStyle)
		{
			drawPoint(a_graphics,a_position.X,a_position.Y,a_layoutManager,a_color,a_drawPointStyle);
		}
		#endregion

	}
}
