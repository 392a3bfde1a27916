/*
 * Abstract base for a plotted series. It holds the point list, the display names, the color, the
 * visibility flag and the Y axis that subclasses use to turn values into screen positions.
 * Subclasses supply paint and createPen.
 */
using System.Drawing;
using System.Collections;

namespace IXRIRIO.IGfTV
{
	public abstract class CGraph:IPaint
	{
		#region Fields
		protected string m_strName;
		protected string m_strShortName;
		protected Color  m_color;
		protected CYAxe  m_YAxe;
		protected bool m_bVisible = true;
		protected ArrayList m_points = new ArrayList();
		#endregion

		#region Constructors
		protected CGraph()
		{
		}
		#endregion
		
		#region Properties
		/// <summary>
		/// The setter replaces the list reference. Subclasses such as CBarGraph cast each entry to
		/// CGraphPoint and may reorder the list while painting.
		/// </summary>
		public ArrayList points
		{
			get{return m_points;}
			set{m_points=value;}
		}
		public bool visible
		{
			get{return m_bVisible;}
			set{m_bVisible = value;}
		}
		public string name
		{
			get{return m_strName;}
			set{m_strName = value;}
		}
		public string shortName
		{
			get{return m_strShortName;}
			set{m_strShortName=value;}
		}
		public Color color
		{
			get{return m_color;}
			set{m_color = value;}
		}
		public CYAxe YAxe
		{
			get{return m_YAxe;}
			set{m_YAxe=value;}
		}
		#endregion

		#region Methods
		#region IPaint-Implementup
		public abstract void paint(Graphics a_graphics,CLayoutManager a_LayoutManager,bool a_bPreview);
		#endregion

		public abstract Pen createPen(bool a_bPreview,CLayoutManager a_LayoutManager);
		#endregion
	}


}
