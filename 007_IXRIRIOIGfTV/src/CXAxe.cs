/*
 * Lays out, draws and converts values for the chart's horizontal axis. calculateY sets the height
 * and puts the axis at the bottom of viewRect; calculateX then spans it from the first y-axis to
 * the legend, places the arrow start m_fInnerTop and the name box, and scales. calculateX reads
 * middle and m_fTextHeight, so calculateY has to run first. Values from currentMin over
 * currentRange map linearly onto m_rect.Left to m_fInnerTop.
 */
using System;

using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// die horizontale Achse
	/// </summary>
	public class CXAxe : CAxe
	{
		private float m_fTextHeight;
		/// <summary>
		/// Box right of the arrow for the axis name; tick labels overlapping it are skipped.
		/// </summary>
		private RectangleF m_nameRect;
		/// <summary>
		/// Versatz der Beschriftung gegenueber den Skalenstrichen (in Werten)
		/// </summary>
		protected double m_fLabelOffset = 0;

		public CXAxe():base()
		{
		}

		public CXAxe(double a_fAbsoluteMin, double a_fAbsoluteRange, double a_fCurrentMin, double a_fCurrentRange,
			double a_fMinRange, string a_strPrintFormatString)
			:base(a_fAbsoluteMin,a_fAbsoluteRange,a_fCurrentMin,a_fCurrentRange,a_fMinRange,a_strPrintFormatString) 
		{
		}

		/// <summary>
		/// zeichnen
		/// </summary>
		public void paint(Graphics a_graphics,CLayoutManager a_LayoutManager)
		{
			Pen pLine=new Pen(m_color,a_LayoutManager.dist1.Y/4);
			// Rounds to a whole pixel so the line stays sharp: 47.6 becomes 48.
			float fMiddle=(float) ((int) (middle+0.5f));
			a_graphics.DrawLine(pLine,m_rect.Left,fMiddle,m_fInnerTop,fMiddle);
			//Graph-Pfeil zeichnen
			a_graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
			// Smoothing is on only for the arrow, which runs arrowSize.X right of m_fInnerTop with
			// two strokes back to half its length, a quarter arrow height up and down.
			a_graphics.DrawLine(pLine,m_fInnerTop,fMiddle,m_fInnerTop+a_LayoutManager.arrowSize.X,fMiddle);
			a_graphics.DrawLine(pLine,m_fInnerTop+a_LayoutManager.arrowSize.X,fMiddle,
				m_fInnerTop+a_LayoutManager.arrowSize.X/2,fMiddle-a_LayoutManager.arrowSize.Y/4);
			a_graphics.DrawLine(pLine,m_fInnerTop+a_LayoutManager.arrowSize.X,fMiddle,
				m_fInnerTop+a_LayoutManager.arrowSize.X/2,fMiddle+a_LayoutManager.arrowSize.Y/4);
			a_graphics.SmoothingMode=SmoothingMode.None;

			//Skalierung zeichnen
			StringFormat format=new StringFormat();
			format.Alignment=StringAlignment.Center;
			foreach (double fValue in scales)
			{
				double item=(double) fValue;
				int nTickPositionX=(int) (convertValueXToScreenX(item)+0.5f);
				a_graphics.DrawLine(pLine,nTickPositionX,middle-a_LayoutManager.arrowSize.Y/2,
					nTickPositionX,middle+a_LayoutManager.arrowSize.Y/2);
				// Every scale value gets a tick, but a label whose offset value passes currentMax
				// is left out.
				if (item+m_fLabelOffset>currentMax)
					continue;
				string strText=getNumberString(item);
				float fTextWidth=a_LayoutManager.currentStringExGDI.getStringWidth(strText,a_LayoutManager.normalFont)+a_LayoutManager.dist1.X;
				RectangleF rect=new RectangleF(convertValueXToScreenX(item+m_fLabelOffset)-fTextWidth/2,
					middle+a_LayoutManager.arrowSize.Y/2+a_LayoutManager.dist1.Y/2,fTextWidth,m_fTextHeight);
				//Keine Überschneidung mit dem Namen!!!
				if (CLayoutManager.rectangleIntersectsWith(rect,m_nameRect))
					continue;
				a_LayoutManager.currentStringExGDI.drawString(strText,a_LayoutManager.normalFont,
					m_color,rect,format);
			}
			//Nulllinie zeichnen, sofern man sie sieht
			if ((currentMin<=0)&&(currentMax>=0))
			{
				int nHorizontalPos=(int) (convertValueXToScreenX(0)+0.5f);
				a_graphics.DrawLine(SystemPens.ControlText,nHorizontalPos,a_LayoutManager.graphRect.Top,
					nHorizontalPos,a_LayoutManager.graphRect.Bottom);
			}
			//Name zeichnen
			format.Alignment=StringAlignment.Near;
			a_LayoutManager.currentStringExGDI.drawString(getNameString(),a_LayoutManager.normalFont,
				m_color,m_nameRect,format);
			pLine.Dispose();
		}

		/// <summary>
		/// Berechnet die y-Werte der x-Achse: sie liegt unten in der Ansicht
		/// </summary>
		/// <param name="a_layoutManager">der LayoutManager</param>
		public void calculateY(CLayoutManager a_layoutManager)
		{
			m_fTextHeight=a_layoutManager.currentStringExGDI.getStringHeight("Hq",a_layoutManager.normalFont,1e9f);
			m_rect.Height=a_layoutManager.arrowSize.Y+a_layoutManager.dist1.Y+m_fTextHeight;
			m_rect.Y=a_layoutManager.viewRect.Bottom-m_rect.Height;
			m_fMiddle=a_layoutManager.arrowSize.Y/2;
		}

		/// <summary>
		/// Berechnet die x-Werte der x-Achse: von der linken y-Achse bis zur Legende
		/// </summary>
		/// <param name="a_layoutManager">der LayoutManager</param>
		public void calculateX(CLayoutManager a_layoutManager)
		{
			// Starts at the middle of the first y-axis, so YAxes must not be empty.
			m_rect.X=a_layoutManager.YAxes[0].middle;
			m_rect.Width=a_layoutManager.legendAreaRect.Left-m_rect.X;
			//Platz für den Namen rechts vom Pfeil
			float fNameWidth=a_layoutManager.arrowSize.X*0.5f+a_layoutManager.dist1.X+
				a_layoutManager.currentStringExGDI.getStringWidth(getNameString(),a_layoutManager.normalFont);
			if (a_layoutManager.YAxes.Length>1)
			{
				//rechte y-Achse: sie hält den Platz für den Namen frei
				m_fInnerTop=a_layoutManager.YAxes[1].middle;
			}
			else
			{
				// Leaves room for the name or at least arrow and gap: Right 500, name width 60,
				// arrow 16 and gap 5 give max(60, 21) = 60 and m_fInnerTop 440.
				m_fInnerTop=m_rect.Right-Math.Max(fNameWidth,a_layoutManager.arrowSize.X+a_layoutManager.dist1.X);
			}
			// Starts half an arrow and half a gap right of m_fInnerTop and ends at m_fInnerTop
			// plus the name width, which in the single-axis case is m_rect.Right whenever the name
			// width is at least arrow plus gap.
			m_nameRect=new RectangleF(m_fInnerTop+a_layoutManager.arrowSize.X/2+a_layoutManager.dist1.X/2,
				middle+a_layoutManager.arrowSize.Y/2+a_layoutManager.dist1.Y/2,
				fNameWidth-a_layoutManager.arrowSize.X/2-a_layoutManager.dist1.X/2,m_fTextHeight);
			scale(a_layoutManager);
		}

		/// <summary>
		/// Die Mitte
		/// </summary>
		public override float middle
		{
			get {return m_rect.Top+m_fMiddle;}
		}

		public override void scale(CLayoutManager a_layoutManager)
		{
			this.checkValidAxeState();
			m_fTextHeight=a_layoutManager.currentStringExGDI.getStringHeight("9,",a_layoutManager.normalFont,1e9f);
			float fTextWidth=Math.Max(
				a_layoutManager.currentStringExGDI.getStringWidth(getNumberString(absoluteMin),a_layoutManager.normalFont),
				a_layoutManager.currentStringExGDI.getStringWidth(getNumberString(absoluteMax),a_layoutManager.normalFont));
			// Each tick needs the label width plus two gaps, with at least 2 ticks: 400 pixels
			// with 30-pixel labels and 5-pixel gaps give 10.
			int nMaxScales=(int) ((m_fInnerTop-m_rect.Left)/(a_layoutManager.dist1.X*2+fTextWidth));
			if (nMaxScales<2)
				nMaxScales=2;
			calculateScale(nMaxScales,new double[] {0.1,0.125,0.2,0.25,0.5,1});
		}

		/// <summary>
		/// Wandelt einen Wert in einen Bildschirm-Koordinatenwert um
		/// </summary>
		/// <param name="a_fValue">der umzuwandelnde Wert</param>
		/// <returns>Bildschirm-Koordinate</returns>
		public float convertValueXToScreenX(double a_fValue)
		{
			// Pixels per value: Left 40, m_fInnerTop 440 and range 100 from 0 give 4, so 25 maps
			// to 140.
			double factorX=(m_fInnerTop-m_rect.Left)/currentRange;
			return (float) (m_rect.Left+(a_fValue-currentMin)*factorX);
		}

		/// <summary>
		/// Bildschirm-Koordinate in Werte umwandeln
		/// </summary>
		/// <param name="a_fValue">Bildschirm-Koordinate</param>
		/// <returns>Wert</returns>
		public double convertScreenXToValueX(float a_fValue)
		{
			double factorX=(m_fInnerTop-m_rect.Left)/currentRange;
			// Inverts convertValueXToScreenX: 140 gives (140-40)/4 + 0 = 25.
			return (a_fValue-m_rect.Left)/factorX+currentMin;
		}
	}
}
