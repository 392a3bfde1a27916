/*
 * Lays out and paints a graph's title in the strip between the top of the view and the top of the
 * graph area. calculateRect sets that strip from the axes' rectangles and must run before paint.
 */
using IXRIRIO.DTMCommonTools;
using System.Drawing;

namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// Die Klasse haelt einen Graphen umschliessenden Rahmen
	/// mit Namen.
	/// </summary>
	public class CGraphName:IPaint
	{
		#region Fields
		private string m_strName;
		private RectangleF m_rect;
		#endregion

		#region Constructor
		public CGraphName(string a_strName)
		{
			m_strName = a_strName;
		}
		#endregion

		#region Properties
		public RectangleF rect
		{
			get{return m_rect;}
		}
		#endregion

		#region Methods
		#region IPaint
		public void paint(Graphics a_graphics,CLayoutManager a_LayoutManager,bool a_bPreview)
		{
			if (m_strName == "")
				return;

			StringFormat stringFormat = new StringFormat();
			stringFormat.LineAlignment = StringAlignment.Near;
			stringFormat.Alignment = StringAlignment.Center;
			RectangleF stringRect = new RectangleF();
			stringRect.Height = m_rect.Height;
			stringRect.Y = m_rect.Y;
			float fWidth = a_LayoutManager.dist1.X+a_LayoutManager.currentStringExGDI.getStringWidth(m_strName,a_LayoutManager.largeFont);
			stringRect.Width = fWidth;
			// The title is centered over graphRect and then kept inside m_rect: first it is
			// shifted left if it passes the right edge, then shifted right if it passes the left
			// edge, and finally its width is trimmed. Example: graphRect X 100 and width 200,
			// m_rect from 100 to 300, and a text width of 240 give X 80, which shifts to 60, then
			// to 100, with the width cut to 200.
			stringRect.X = a_LayoutManager.graphRect.X+((a_LayoutManager.graphRect.Width-fWidth)/2);
			if (stringRect.Right>m_rect.Right)
			{
				stringRect.X-=(stringRect.Right-m_rect.Right);
			}
			if (stringRect.Left<m_rect.Left)
			{
				stringRect.X+=(m_rect.Left-stringRect.Left);
			}
			if (stringRect.Right>m_rect.Right)
			{
				stringRect.Width-=(stringRect.Right-m_rect.Right);
			}
			if (stringRect.Width<0) 
			{
				stringRect.Width=0;
			}
			a_LayoutManager.currentStringExGDI.drawString(m_strName,a_LayoutManager.largeFont,SystemColors.ControlText,stringRect,stringFormat);
		}
		#endregion

		public void calculateRect(CLayoutManager a_layoutManager)
		{
			// This reads YAxes[0], so at least one Y axis is required. With a second axis the
			// strip ends at that axis's left edge; otherwise it ends at the X axis innerTop value.
			m_rect.X = a_layoutManager.YAxes[0].rect.Right;

			float fRightBorder = a_layoutManager.XAxe.innerTop;
			if (a_layoutManager.YAxes.Length > 1)
			{
				fRightBorder = a_layoutManager.YAxes[1].rect.Left;
			}
			m_rect.Width = fRightBorder - m_rect.Left;			
			m_rect.Y = a_layoutManager.viewRect.Top;
			m_rect.Height = a_layoutManager.graphRect.Top - m_rect.Top;
		}

		public override string ToString()
		{
			return m_strName;			
		}
		#endregion
	}
}
