/*
 * Bundles one series of graph points with its two axes, a colour, a name and a flags word that
 * holds its display options. Each bool property reads or changes one bit of m_Flags, while the
 * flags property replaces all bits at once. processOffsets shifts the series so that its smallest
 * active X becomes zero. It then clears automaticXOffsetTrim, so a second call leaves the data
 * alone.
 */
using System;
using System.Drawing;
using System.Collections;

namespace IXRIRIO.DTMCommonTools
{
	public class CGraphPresentation
	{
		/// <summary>
		/// Holds CGraphPoint elements; processOffsets replaces them in place, so the list passed in
		/// is the one changed.
		/// </summary>
		private IList				m_GraphData;
		private CAxe				m_XAxe;
		private CAxe				m_YAxe;
		private TGraphPresentationFlags		m_Flags;
		private Color				m_Color;
		private string				m_strName = "";

		public CGraphPresentation(IList a_GraphData, 
			CAxe		a_XAxe, 
			CAxe		a_YAxe, 
			TGraphPresentationFlags		a_Flags, 
			Color		a_Color,
			string		a_strName)
		{
			m_GraphData	= a_GraphData;
			m_XAxe		= a_XAxe;
			m_YAxe		= a_YAxe;
			m_Flags		= a_Flags;
			m_Color		= a_Color;
			m_strName	= a_strName;
		}

		/// <summary>
		/// Only active points set the minimum, but every point is shifted by it. Example: active X
		/// values 3, 5 and 7 become 0, 2 and 4. If no point is active, xMin stays Double.MaxValue
		/// and that amount is subtracted from every X.
		/// </summary>
		public void processOffsets()
		{
			if(!automaticXOffsetTrim)
				return;

			double xMin = Double.MaxValue;
			foreach(CGraphPoint p in m_GraphData)
			{
				if(p.bActive)
					xMin = Math.Min(p.X, xMin);
			}

			for(int i=0; i<m_GraphData.Count; ++i)
			{
				CGraphPoint cur = (CGraphPoint)m_GraphData[i];
				// Each point is replaced by a new one that keeps its Y and active state.
				m_GraphData[i] = new CGraphPoint(cur.X-xMin, cur.Y, cur.bActive);
			}

			// Clearing the flag makes later calls return at once instead of shifting again.
			automaticXOffsetTrim = false;
		}

		public IList graphData
		{
			get {return m_GraphData;}
			set{m_GraphData = value;}
		}

		public CAxe XAxe
		{
			get {return m_XAxe;}
			set{m_XAxe = value;}
		}

		public CAxe YAxe
		{
			get {return m_YAxe;}
			set{m_YAxe = value;}
		}

		public TGraphPresentationFlags flags
		{
			get {return m_Flags;}
			set{m_Flags = value;}
		}

		public Color color
		{
			get {return m_Color;}
			set{m_Color = value;}
		}

		/// <summary>
		/// Setting true ORs in the bit, and setting false clears only that bit, leaving the other
		/// options unchanged; the properties below follow the same pattern.
		/// </summary>
		public bool showAxis
		{
			get { return (m_Flags & TGraphPresentationFlags.ShowAxis) != 0;}
			set 
			{
				if(value)
					m_Flags |= TGraphPresentationFlags.ShowAxis;
				else
					m_Flags &= ~TGraphPresentationFlags.ShowAxis;
			}
		}

		public bool showGridX
		{
			get { return (m_Flags & TGraphPresentationFlags.ShowGridX) != 0;}
			set 
			{
				if(value)
					m_Flags |= TGraphPresentationFlags.ShowGridX;
				else
					m_Flags &= ~TGraphPresentationFlags.ShowGridX;
			}
		}

		public bool showGridY
		{
			get { return (m_Flags & TGraphPresentationFlags.ShowGridY) != 0;}
			set 
			{
				if(value)
					m_Flags |= TGraphPresentationFlags.ShowGridY;
				else
					m_Flags &= ~TGraphPresentationFlags.ShowGridY;
			}
		}

		public bool autoScaleY
		{
			get { return (m_Flags & TGraphPresentationFlags.autoScaleY) != 0;}
			set 
			{
				if(value)
					m_Flags |= TGraphPresentationFlags.autoScaleY;
				else
					m_Flags &= ~TGraphPresentationFlags.autoScaleY;
			}
		}

		public bool dataIsRelativ
		{
			get { return (m_Flags & TGraphPresentationFlags.DataIsRelativ) != 0;}
			set 
			{
				if(value)
					m_Flags |= TGraphPresentationFlags.DataIsRelativ;
				else
					m_Flags &= ~TGraphPresentationFlags.DataIsRelativ;
			}
		}

		public bool showPoints
		{
			get { return (m_Flags & TGraphPresentationFlags.ShowPoints) != 0;}
			set 
			{
				if(value)
					m_Flags |= TGraphPresentationFlags.ShowPoints;
				else
					m_Flags &= ~TGraphPresentationFlags.ShowPoints;
			}
		}

		/// <summary>
		/// Checked and then cleared by processOffsets, so the flag is consumed by a single shift.
		/// </summary>
		public bool automaticXOffsetTrim
		{
			get { return (m_Flags & TGraphPresentationFlags.automaticXOffsetTrim) != 0;}
			set 
			{
				if(value)
					m_Flags |= TGraphPresentationFlags.automaticXOffsetTrim;
				else
					m_Flags &= ~TGraphPresentationFlags.automaticXOffsetTrim;
			}
		}

		public string name
		{
			get {return m_strName;}
			set{m_strName = value;}
		}
	}
}
