using System;
using System.Drawing;
using IXRIRIO.IGfTV;

namespace IXRIRIO.DTM3730_X
{
  /// <summary>
  /// contains all information for a single graph
  /// </summary>
  internal class CGraphInfo
  {
    // the graph itself
    private  CGraph   m_graph;

    // the defaults
    private  Color    m_defaultColor;
	  private float     m_fDefaultTension;
	  private TDashStyle m_DefaultDashStyle;
	  private TDrawPointStyles  m_DefaultDrawPointStyle;

    // parameter ids to read from
    private int[]   m_nXParameterIDs;
    private int[]   m_nYParameterIDs;

    // Convert factor of physical unit
    private double  m_fConvertFactorX = 1;
    private double  m_fConvertFactorY = 1;

    // communication ids
    private string  m_strXCommIDHeader = "";
    private string  m_strYCommIDHeader = "";
    private int[]   m_nXCommIDs;
    private int[]   m_nYCommIDs;

    public CGraphInfo (CGraph a_graph, int[] a_nXPartameterIDs, int[] a_nYPartameterIDs,
                       double a_fConvertFactorX, double a_fConvertFactorY,
                       string a_strXCommIDHeader, int[] a_nXCommIDs, string a_strYCommIDHeader, int[] a_nYCommIDs)
    {
      m_graph = a_graph;

      m_nXParameterIDs = a_nXPartameterIDs;
      m_nYParameterIDs = a_nYPartameterIDs;

      m_fConvertFactorX = a_fConvertFactorX;
      m_fConvertFactorY = a_fConvertFactorY;

      m_nXCommIDs      = a_nXCommIDs;
      m_nYCommIDs      = a_nYCommIDs;

      m_strXCommIDHeader = a_strXCommIDHeader; 
      m_strYCommIDHeader = a_strYCommIDHeader;

      // keep defaults of left graph
      m_defaultColor = m_graph.color;
      if (m_graph is CLineGraph)
      {
        m_DefaultDashStyle     = lineGraph.dashStyle;
		    m_DefaultDrawPointStyle = lineGraph.drawPointStyle;
		    m_fDefaultTension      = lineGraph.tension;
      }
    }

    public string XCommIDHeader 
    {
      get {return m_strXCommIDHeader; } 
      set {m_strXCommIDHeader = value;}
    }

    public string YCommIDHeader 
    {
      get {return m_strYCommIDHeader;}
      set {m_strYCommIDHeader = value;}
    }

    /// <summary>
    /// apply default settings for graph
    /// </summary>
    public void applyDefaults ()
    {
      m_graph.color = m_defaultColor;
      if (m_graph is CLineGraph)
      {
		    lineGraph.dashStyle     = m_DefaultDashStyle;
		    lineGraph.drawPointStyle = m_DefaultDrawPointStyle;
		    lineGraph.tension       = m_fDefaultTension;
      }

      m_graph.visible = true;
    }


    /// <summary>
    /// Get/Set ConvertFactor
    /// </summary>
    public double convertFactorX
    {
      get { return m_fConvertFactorX; }
      set { m_fConvertFactorX = value; }
    }

    /// <summary>
    /// Get/Set ConvertFactor
    /// </summary>
    public double convertFactorY
    {
      get { return m_fConvertFactorY; }
      set { m_fConvertFactorY = value; }
    }

    /// <summary>
    /// Get/Set the line graph
    /// </summary>
    public CLineGraph lineGraph
    {
      get { return m_graph as CLineGraph; } 
      set { m_graph = value; }
    }

    /// <summary>
    /// Get/Set the bar graph
    /// </summary>
    public CBarGraph barGraph
    {
      get { return m_graph as CBarGraph; }
      set { m_graph = value; }
    }

    /// <summary>
    /// Get/Set Graph
    /// </summary>
    public CGraph graph
    {
      get { return m_graph; }
      set { m_graph = value; }
    }


    /// <summary>
    /// Get/Set XParameterIDs
    /// </summary>
    public int[] XParameterIDs
    {
      get { return m_nXParameterIDs; }
      set { m_nXParameterIDs = value; }
    }

    /// <summary>
    /// Get/Set YParameterIDs
    /// </summary>
    public int[] YParameterIDs
    {
      get { return m_nYParameterIDs; }
      set { m_nYParameterIDs = value; }
    }

    /// <summary>
    /// Get/Set XCommIDs
    /// </summary>
    public int[] XCommIDs
    {
      get { return m_nXCommIDs; }
      set { m_nXCommIDs = value; }
    }

    /// <summary>
    /// Get/Set YCommIDs
    /// </summary>
    public int[] YCommIDs
    {
      get { return m_nYCommIDs; }
      set { m_nYCommIDs = value; }
    }
  }
}
