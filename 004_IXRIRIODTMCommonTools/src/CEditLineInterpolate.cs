using System;

namespace IXRIRIO.DTMCommonTools
{
	public partial class CEditLine
	{
		/// <summary>
		/// Tops the points up toward a_nCount: while there are fewer, a point is put on the line in
		/// the middle of the widest X gap, as long as both halves keep the minimum spacing
		/// (DeltaX, DeltaY). Fewer than two points, or no gap wide enough, leave the count short.
		/// </summary>
		private void interpolateToPointCount(int a_nCount)
		{
			bool bAdded = false;
			while (m_data.Count < a_nCount && m_data.Count >= 2)
			{
				int nGap = -1;
				double fWidest = 0.0;
				for (int i = 1; i < m_data.Count; ++i)
				{
					CGraphPoint a = (CGraphPoint) m_data[i-1];
					CGraphPoint b = (CGraphPoint) m_data[i];
					if (b.X - a.X > fWidest
						&& (b.X - a.X) / 2 >= m_fDeltaX - (1e-12)
						&& Math.Abs(b.Y - a.Y) / 2 >= m_fDeltaY - (1e-12))
					{
						fWidest = b.X - a.X;
						nGap = i;
					}
				}
				if (nGap < 0)
					break;
				CGraphPoint p1 = (CGraphPoint) m_data[nGap-1];
				CGraphPoint p2 = (CGraphPoint) m_data[nGap];
				m_data.Insert(nGap, new CGraphPoint((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2));
				bAdded = true;
			}
			if (bAdded)
				updateGridFromPoints();
		}
	}
}
