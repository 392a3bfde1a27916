/*
 * Pairs a Y value with its line graph and caches the screen Y computed once through the graph's Y
 * axis at construction. Sorting orders marks by ascending screen Y, and later axis changes are not
 * reflected. CompareTo throws an InvalidCastException for any object that is not a CYMarkInfo.
 */
using System;

namespace IXRIRIO.IGfTV
{
    internal class CYMarkInfo: IComparable
    {
        double m_fY = 0;
        CLineGraph m_graph = null;
        float m_fScreenY = 0;
        public CYMarkInfo(double a_fY, CLineGraph a_graph)
        {
            m_graph = a_graph;
            m_fY = a_fY;
            m_fScreenY = m_graph.YAxe.convertValueYToScreenY(m_fY);
        }
        public double Y { get { return m_fY; } }
        public CYAxe yaxe { get { return m_graph.YAxe; } }
        public CLineGraph graph { get { return m_graph; } }
        public float screenY { get { return m_fScreenY; } }
        public int CompareTo(Object o)
        {
            return m_fScreenY.CompareTo( ((CYMarkInfo) o).m_fScreenY );
        }
    }
}
