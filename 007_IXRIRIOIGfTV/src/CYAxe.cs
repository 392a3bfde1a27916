/*
 * Lays out and draws one vertical chart axis. The layout runs in three steps: calculateWidth sets
 * the width and the axis-line offset m_fMiddle, calculatePosX places the axis horizontally, and
 * calculateY sets the height and m_fInnerTop and then runs scale for the tick values.
 * calculatePosX reads widths set by calculateWidth, and calculateY reads XAxe.middle. paint then
 * draws the zoom marker, the axis line with its arrow, the ticks and labels, the zero line and the
 * name. The two convert methods map values between currentMin..currentMax and the screen span from
 * m_rect.Bottom up to m_fInnerTop.
 */
using System;

using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.CodeDom.Compiler;
using Microsoft.CSharp;

namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// ein vertikale Achse
	/// </summary>
	public class CYAxe : CAxe
	{
		/// <summary>
		/// Height of one label line, measured by scale. scale uses it to space the ticks, and paint
		/// uses it to center each label on its tick.
		/// </summary>
		private float m_fTextHeight;

		private bool m_bRightAxe=false;
		/// <summary>
		/// Set by calculateWidth when the axis is index 1. It puts the labels right of the axis
		/// line and switches them to near alignment.
		/// </summary>
		private bool m_bRightGraph=false;
		private bool m_bShowZoomArea=true;
		public CYAxe():base()
		{
		}

		public CYAxe(double a_fAbsoluteMin, double a_fAbsoluteRange, double a_fCurrentMin, double a_fCurrentRange,
			double a_fMinRange, string a_strPrintFormatString)
			:base(a_fAbsoluteMin,a_fAbsoluteRange,a_fCurrentMin,a_fCurrentRange,a_fMinRange,a_strPrintFormatString) 
		{
		}
		public bool showZoomArea
		{
			get {return m_bShowZoomArea;}
			set {m_bShowZoomArea=value;}
		}
		
		/// <summary>
		/// rechte Achse
		/// </summary>
		public bool rightAxe
		{
			get {return m_bRightAxe;}
			set {m_bRightAxe=value;}
		}

		/// <summary>
		/// zeichnen
		/// </summary>
		public void paint(Graphics a_graphics,CLayoutManager a_LayoutManager)
		{
			Pen pLine=new Pen(m_color,a_LayoutManager.dist1.X/4);

			// The zoom marker is drawn only while zoomed in, meaning the current range is smaller
			// than the absolute range by more than a 1e-9 tolerance.
			if ((showZoomArea)&&(absoluteRange-currentRange>1e-9))
			{
				//Zoombereich zeichnen
				LinearGradientBrush brush = new LinearGradientBrush(new RectangleF(middle-a_LayoutManager.dist1.X,0,a_LayoutManager.dist1.X*2,1),
						Color.Black,Color.Black,0f);
				// The horizontal gradient spans 2*dist1.X around the axis line. It is fully
				// transparent at both edges and has alpha 192 in the center.
				ColorBlend cb = new ColorBlend(3);
				cb.Colors = new Color[3] {Color.FromArgb(0,255,192,0),Color.FromArgb(192,255,192,0),Color.FromArgb(0,255,192,0)};
				cb.Positions = new float[3] {0,0.5f,1.0f};
				brush.InterpolationColors = cb;

				// The marker height is the visible share of the full range, clamped to at least
				// dist1.Y so it stays visible. Example: graph height 400, absolute range 100 and
				// current range 25 give 100 px.
				float heightForZoomArea=(float) (a_LayoutManager.graphRect.Height/(absoluteRange/currentRange));
				if (heightForZoomArea<a_LayoutManager.dist1.Y)
					heightForZoomArea=a_LayoutManager.dist1.Y;
				// The offset from the graph bottom is proportional to currentMin-absoluteMin. The
				// marker height is then subtracted because the rectangle is filled from its top.
				// Example: factor 4 and an offset of 50 give 200, so with bottom 500 the top is
				// 500-200-100=200.
				double factorY=a_LayoutManager.graphRect.Height/absoluteRange;
				float posY=(float) (factorY*(currentMin-absoluteMin));
				posY=(a_LayoutManager.graphRect.Bottom-posY-heightForZoomArea);
				a_graphics.FillRectangle(brush,middle-a_LayoutManager.dist1.X,posY,a_LayoutManager.dist1.X*2+1,heightForZoomArea);
				brush.Dispose();
			}
			// middle is rounded to a whole pixel so that the line, arrow and ticks all share the
			// same x.
			a_graphics.DrawLine(pLine,(float) ((int) (middle+0.5f)),innerTop,(float) ((int) (middle+0.5f)),m_rect.Bottom);
			//Graph-Pfeil zeichnen
			a_graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
			// The arrow is a shaft above innerTop plus two strokes from the tip down to half the
			// arrow height, each a quarter of the arrow width to the side. Antialiasing is enabled
			// only for the arrow.
			a_graphics.DrawLine(pLine,(float) ((int) (middle+0.5f)),innerTop,(float) ((int) (middle+0.5f)),innerTop-a_LayoutManager.arrowSize.Y);
			a_graphics.DrawLine(pLine,(float) ((int) (middle+0.5f)),innerTop-a_LayoutManager.arrowSize.Y,
				(float) ((int) (middle+0.5f))-a_LayoutManager.arrowSize.X/4,innerTop-a_LayoutManager.arrowSize.Y/2);
			a_graphics.DrawLine(pLine,(float) ((int) (middle+0.5f)),innerTop-a_LayoutManager.arrowSize.Y,
				(float) ((int) (middle+0.5f))+a_LayoutManager.arrowSize.X/4,innerTop-a_LayoutManager.arrowSize.Y/2);
			a_graphics.SmoothingMode=SmoothingMode.None;

			//Skalierung zeichnen
			StringFormat format=new StringFormat();
			// For a left axis the labels are right-aligned so that they end next to the tick.
			format.Alignment=StringAlignment.Far;
			if (m_bRightGraph)
				format.Alignment=StringAlignment.Near;
			RectangleF rect;
			foreach (double fValue in scales)
			{
				double item=(double) fValue;
				int nTickPositionY=(int) (convertValueYToScreenY(item)+0.5f);
				a_graphics.DrawLine(pLine,middle-a_LayoutManager.arrowSize.X/2,nTickPositionY,
					middle+a_LayoutManager.arrowSize.X/2,nTickPositionY);
				// The label box spans from the axis's left edge (plus half of dist1.X) to just
				// before the tick, centered vertically on the tick.
				rect=new RectangleF(m_rect.Left+a_LayoutManager.dist1.X/2,nTickPositionY-m_fTextHeight/2,
					m_fMiddle-a_LayoutManager.arrowSize.X/2-a_LayoutManager.dist1.X,m_fTextHeight);
				if (m_bRightGraph)
				{
					//Zeichne den Text rechts
					rect=new RectangleF(m_rect.Left+m_fMiddle+a_LayoutManager.arrowSize.X/2+a_LayoutManager.dist1.X/2,
						nTickPositionY-m_fTextHeight/2,m_rect.Width-m_fMiddle-a_LayoutManager.arrowSize.X/2-a_LayoutManager.dist1.X,m_fTextHeight);
					//Keine Überschneidung mit der x-Achse!!!
					if (CLayoutManager.rectangleIntersectsWith(rect,a_LayoutManager.XAxe.rect))
						continue;
				}
				// Labels for a right axis whose box overlaps the x-axis rectangle were skipped by
				// the continue above.
				a_LayoutManager.currentStringExGDI.drawString(getNumberString(item),a_LayoutManager.normalFont,
					m_color,rect,format);
			}
			//Nulllinie zeichnen, sofern man sie sieht
			if ((currentMin<=0)&&(currentMax>=0))
			{
				// The zero line spans the whole graph rectangle. It is drawn only when 0 lies
				// inside the current range.
				int nVerticalPos=(int) (convertValueYToScreenY(0)+0.5f);
				a_graphics.DrawLine(SystemPens.ControlText,a_LayoutManager.graphRect.Left,nVerticalPos,
					a_LayoutManager.graphRect.Right,nVerticalPos);
			}
			//Name zeichnen
			RectangleF rect2=new RectangleF(m_rect.Left,m_rect.Top,m_rect.Width,m_fInnerTop-a_LayoutManager.arrowSize.Y-m_rect.Top);
			a_LayoutManager.currentStringExGDI.drawString(getNameString(),a_LayoutManager.normalFont,
				m_color,rect2,format);
		}
		/// <summary>
		/// Berechnet die x-Werte der y-Achse
		/// </summary>
		/// <param name="a_nNr">0 falls es die linke y-Achse ist, 1 falls die rechte</param>
		/// <param name="a_layoutManager">der LayoutManager</param>
		public void calculateWidth(int a_nNr,CLayoutManager a_layoutManager)
		{
			//Wie breit sind die Skalierungszahlen höchstens?
			float fArrowWidth=a_layoutManager.arrowSize.X;
			// Only the labels for absoluteMax and absoluteMin are measured. The wider one, plus
			// dist1.X, sets the label width.
			float fAxeWidth=a_layoutManager.dist1.X+a_layoutManager.currentStringExGDI.getStringWidth(getNumberString(absoluteMax),
				a_layoutManager.normalFont);
			fAxeWidth=Math.Max(fAxeWidth,a_layoutManager.dist1.X+
				a_layoutManager.currentStringExGDI.getStringWidth(getNumberString(absoluteMin),
				a_layoutManager.normalFont));
			//Max.Gesamtbreite
			float fattribWidth=a_layoutManager.currentStringExGDI.getStringWidth(getNameString(),a_layoutManager.normalFont);			
			if (a_nNr==1) 
			{
				//rechte Achse
				m_bRightGraph=true;
				// A right axis must also be wide enough for the x axis name next to half the arrow
				// and a dist1.X gap.
				fAxeWidth=Math.Max(fAxeWidth,a_layoutManager.arrowSize.X*0.5f+a_layoutManager.dist1.X+a_layoutManager.currentStringExGDI.getStringWidth(a_layoutManager.XAxe.getNameString(),
					a_layoutManager.normalFont));
				fArrowWidth+=fAxeWidth;
				// The block of arrow plus labels is placed at the right of the axis rectangle,
				// with the arrow first. Example: width 80 and block 60 with arrow 8 give m_fMiddle
				// 80-60+4=24.
				m_rect.Width=Math.Max(fattribWidth,fArrowWidth);
				m_fMiddle=m_rect.Width-fArrowWidth+a_layoutManager.arrowSize.X/2;
			}
			else
			{
				//Linke Achse
				fArrowWidth+=fAxeWidth;
				m_bRightGraph=false;
				// For a left axis the labels come first, and the line sits half an arrow width
				// before the end of the block.
				m_fMiddle=fArrowWidth-a_layoutManager.arrowSize.X/2;
				m_rect.Width=Math.Max(fattribWidth,fArrowWidth);
			}
		}

		/// <summary>
		/// Berechnet die X-Position der y-Achse
		/// </summary>
		/// <param name="a_nNr">0 falls es die linke y-Achse ist, 1 falls die rechte</param>
		/// <param name="a_layoutManager">der LayoutManager</param>
		public void calculatePosX(int a_nNr,CLayoutManager a_layoutManager)
		{
			// A right axis sits flush against the legend area, so its width must already be known.
			if (a_nNr==1)
			{
				//rechte y-Achse
				m_rect.X=a_layoutManager.legendAreaRect.Left-m_rect.Width;
			}
			else
			{
				//Linke y-Achse
				float fLeft=a_layoutManager.sideRect.Right;
				//exklusive die linke y-Achse, die eigene darf nicht mitberücksichtigt werden!
				for (int nIndex=a_layoutManager.YAxes.Length-1;nIndex>a_nNr;nIndex--)
				{
					if (nIndex==1)
						continue;
					fLeft+=a_layoutManager.YAxes[nIndex].rect.Width;
				}
				m_rect.X=fLeft;
			}
		}
		/// <summary>
		/// Die Mitte
		/// </summary>
		public override float middle
		{
			// Absolute screen x of the axis line.
			get {return m_rect.Left+m_fMiddle;}
		}
		/// <summary>
		/// Y-Position bestimmen
		/// </summary>
		/// <param name="a_layoutManager"></param>
		public void calculateY(CLayoutManager a_layoutManager)
		{
			//Y-Position holen
			m_rect.Y=a_layoutManager.innerWindowRect.Top;
			//Höhe
			m_rect.Height=a_layoutManager.XAxe.middle-m_rect.Top;
			//Maximale Höhe für Text
			m_fInnerTop=m_rect.Top+a_layoutManager.arrowSize.Y+a_layoutManager.dist1.Y+
				a_layoutManager.currentStringExGDI.getStringHeight("Hq",a_layoutManager.normalFont,1e9f);
			//Textmaße
			scale(a_layoutManager);
		}
		public override void scale(CLayoutManager a_layoutManager)
		{
			this.checkValidAxeState();
			m_fTextHeight=a_layoutManager.currentStringExGDI.getStringHeight("9,",a_layoutManager.normalFont,1e9f);
			// The tick count is the plot span divided by a slot of two dist1.Y gaps plus one text
			// line, with a minimum of 2. Example: 300/(2*5+14)=12.
			int nMaxScales=(int) ((m_rect.Bottom-m_fInnerTop)/(a_layoutManager.dist1.Y*2+m_fTextHeight));
			if (nMaxScales<2)
				nMaxScales=2;
			calculateScale(nMaxScales,new double[] {0.1,0.125,0.2,0.25,0.5,1});
		}
		
		/// <summary>
		/// Wandelt einen Wert in einen Bildschirm-Koordinatenwert um
		/// </summary>
		/// <param name="a_fValue">der umzuwandelnde Wert</param>
		/// <returns>Bildschirm-Koordinate</returns>
		public float convertValueYToScreenY(double a_fValue)
		{
			// currentMin maps to m_rect.Bottom and currentMax maps to m_fInnerTop. Example: bottom
			// 400, innerTop 100, currentMin 0 and range 50 give a factor of 6, so 25 maps to 250.
			double factorY=(m_rect.Bottom-m_fInnerTop)/currentRange;
			return (float) (m_rect.Bottom-(a_fValue-currentMin)*factorY);
		}
		/// <summary>
		/// Bildschirm-Koordinate in Werte umwandeln
		/// </summary>
		/// <param name="a_fValue">Bildschirm-Koordinate</param>
		/// <returns>Wert</returns>
		public double convertScreenYToValueY(float a_fValue)
		{
			// This is the inverse of convertValueYToScreenY. Example: 250 gives (400-250)/6+0=25.
			double factorY=(m_rect.Bottom-m_fInnerTop)/currentRange;
			a_fValue=m_rect.Bottom-a_fValue;
			return a_fValue/factorY+currentMin;
		}

	}
}
