/*
 * Holds a free comment text, placed at the bottom of the legend area and painted there inside an
 * etched frame. calculateRect must run before paint, because it is the only method that sets the
 * rectangle paint frames and writes into.
 */
using System;
using System.Drawing;
using IXRIRIO.DTMCommonTools;


namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// Summary description for CComment.
	/// </summary>
	public class CComment:IPaint
	{
		private string m_strComment;
		private RectangleF m_rect;

		public CComment(string a_strComment)
		{
			m_strComment = a_strComment;
		}

		public string comment
		{
			get{return m_strComment;}
			set{m_strComment = value;}
		}
		public RectangleF rect
		{
			get{return m_rect;}
		}
		#region IPaint-Implementup
		public void paint(Graphics a_graphics,CLayoutManager a_LayoutManager,bool a_bPreview)
		{
			if (m_strComment=="")
				return;
			DTMCommonTools.CManagedControlPaint.DrawBorder3DEtched(a_graphics,(int)m_rect.Left,(int)m_rect.Top,(int)m_rect.Width,(int)m_rect.Height,(int)a_LayoutManager.dist1.X/2);
			StringFormat stringFormat = new StringFormat();
			stringFormat.LineAlignment = StringAlignment.Center;

			RectangleF stringRect = m_rect;
			stringRect.Width = stringRect.Width - a_LayoutManager.dist1.X*2;
			stringRect.X = stringRect.X +a_LayoutManager.dist1.X;
			a_LayoutManager.currentStringExGDI.drawString(m_strComment,a_LayoutManager.normalFont,SystemColors.WindowText,stringRect,stringFormat);
		}
		#endregion

		/// <summary>
		/// The box is the legend width minus one dist1.X, indented by dist1.X. Its height is the
		/// wrapped text height at the box width minus 2*dist1.X, plus 2*dist1.Y, or 0 for an empty
		/// comment. The method returns false when the box is taller than half its width, or taller
		/// than the legend area, in which case the height is clamped to that area. Example: legend
		/// width 200 and dist1.X 10 give a box width of 190 and text wrapped at 170.
		/// </summary>
		public bool calculateRect(CLayoutManager a_Layoutmanager)
		{
			bool bResult = true;
			
			m_rect.Width = Math.Max(1,a_Layoutmanager.legendAreaRect.Width-1*(a_Layoutmanager.dist1.X));
			m_rect.X = a_Layoutmanager.legendAreaRect.Left+1*(a_Layoutmanager.dist1.X);
			m_rect.Height = 0;
			if (m_strComment != "")
				m_rect.Height = a_Layoutmanager.currentStringExGDI.getStringHeight(m_strComment,a_Layoutmanager.normalFont, m_rect.Width-2*(a_Layoutmanager.dist1.X))
								+2*a_Layoutmanager.dist1.Y;

			if (m_rect.Height*2 > m_rect.Width)
			{
				bResult = false;
			}
			
			if (m_rect.Height>a_Layoutmanager.legendAreaRect.Height)
			{
				bResult = false;
				m_rect.Height = a_Layoutmanager.legendAreaRect.Height;
			}
			
			// Anchors the box to the bottom edge of the legend area.
			m_rect.Y = a_Layoutmanager.legendAreaRect.Bottom-m_rect.Height;
			return bResult;
		}
		
	}
}
