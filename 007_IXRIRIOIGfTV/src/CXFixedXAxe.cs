using System;

namespace IXRIRIO.IGfTV
{
	/// <summary>
	/// eine horizontale Achse mit benannten Abschnitten: der Abschnitt i reicht von i bis i+1
	/// </summary>
	public class CXFixedXAxe : CXAxe
	{
		private string[] m_strLabels;

		public CXFixedXAxe(string[] a_strLabels)
			:base(0,Math.Max(1,a_strLabels.Length),0,Math.Max(1,a_strLabels.Length),1,"0")
		{
			m_strLabels = a_strLabels;
		}

		/// <summary>
		/// Namen mittig in den Abschnitten statt an den Skalenstrichen
		/// </summary>
		public bool rangeStrings
		{
			set{m_fLabelOffset = value ? 0.5 : 0;}
		}

		public override void scale(CLayoutManager a_layoutManager)
		{
			this.checkValidAxeState();
			float fTextWidth = 0;
			foreach (string strLabel in m_strLabels)
			{
				fTextWidth = Math.Max(fTextWidth,a_layoutManager.currentStringExGDI.getStringWidth(strLabel,a_layoutManager.normalFont));
			}
			//jeder wievielte Abschnitt beschriftet werden kann
			double fStep = Math.Ceiling(currentRange*(a_layoutManager.dist1.X*2+fTextWidth)/Math.Max(1,m_fInnerTop-m_rect.Left));
			if (fStep<1)
				fStep = 1;
			double fStart = Math.Ceiling(currentMin/fStep-1e-9)*fStep;
			int nCount = (int)Math.Floor((currentMax-fStart)/fStep+1e-9)+1;
			m_fScales = new double[Math.Max(0,nCount)];
			for (int i=0;i<m_fScales.Length;i++)
				m_fScales[i] = fStart+i*fStep;
			m_nMaxScales = m_fScales.Length;
			m_strFormat = "0";
		}

		public override string getNumberString(double a_fValue)
		{
			int nIndex = (int)Math.Floor(a_fValue+0.5-m_fLabelOffset+1e-9);
			if (nIndex<0 || nIndex>=m_strLabels.Length)
				return "";
			return m_strLabels[nIndex];
		}

		public override string getPrintNumberString(double a_fValue)
		{
			return getNumberString(a_fValue);
		}
	}
}
