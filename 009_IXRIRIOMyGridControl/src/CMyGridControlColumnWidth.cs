/*
 * Sets grid column widths to fit their header and cell texts, measured with the control font on a
 * scratch one-pixel bitmap. Each public method then recomputes the column positions and scroll
 * bars, and repaints only while m_bUpdate is false.
 */
using System;
using System.Drawing;

namespace IXRIRIO.MyGridControl
{
	public partial class CMyGridControl
	{
		public void calcacuteFittingColumnWidth(int a_nColumn,int a_nMin,int a_nMax)
		{
			m_nColumnWidth[a_nColumn]=getFittingColumnWidth(a_nColumn,a_nMin,a_nMax);
			generateColumnLeft();
			UpdateScrollBars();
			if(!m_bUpdate) this.Refresh();
		}

		public void calcacuteAllScreenFittingColumnWidths(int a_nMin,int a_nMax)
		{
			int nCount=m_dataTable.getColumnCount();
			if(nCount==0) return;
			int nTotal=0;
			for(int i=0;i<nCount;i++)
			{
				m_nColumnWidth[i]=getFittingColumnWidth(i,a_nMin,a_nMax);
				nTotal+=m_nColumnWidth[i];
			}
			// share the visible width in proportion to the fitting widths
			int nScreen=Math.Max(getGridWidth()-4-m_nLeftSelectColumnWidth,nCount*a_nMin);
			int nLeft=nScreen;
			for(int i=0;i<nCount;i++)
			{
				// The last column takes whatever width is left, so rounding losses from the
				// integer division land there; e.g. fitting widths 100 and 300 on 800 pixels give
				// 100*800/400=200 and then 800-200=600.
				int nWidth=(i==nCount-1) ? nLeft : m_nColumnWidth[i]*nScreen/nTotal;
				m_nColumnWidth[i]=Math.Min(a_nMax,Math.Max(a_nMin,nWidth));
				nLeft-=m_nColumnWidth[i];
			}
			generateColumnLeft();
			UpdateScrollBars();
			if(!m_bUpdate) this.Refresh();
		}

		private int getFittingColumnWidth(int a_nColumn,int a_nMin,int a_nMax)
		{
			Bitmap bitmap=new Bitmap(1,1);
			Graphics graph=Graphics.FromImage(bitmap);
			int nWidth=Math.Max(a_nMin,5);
			int nHeadWidth=(int)graph.MeasureString(m_dataTable.getColumnName(a_nColumn),this.Font).Width+3;
			if(nWidth<nHeadWidth) nWidth=nHeadWidth;
			// Measures at most about 1000 rows; e.g. with 2500 rows nPart is 3 and every third row
			// is measured.
			int nPart = 1+m_dataTable.getRowCount()/1000;
			for(int i=0;i<m_dataTable.getRowCount();i+=nPart)
			{
				int nStrWidth=(int)graph.MeasureString(
					              m_dataTable.getItem(a_nColumn,i),this.Font).Width+3;
				if(nWidth<nStrWidth) nWidth=nStrWidth;
			}
			graph.Dispose();
			bitmap.Dispose();
			return Math.Min(nWidth,a_nMax);
		}
	}
}
