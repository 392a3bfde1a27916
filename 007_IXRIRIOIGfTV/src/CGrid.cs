/*
 * Draws grid lines over the graph rectangle with a pen a quarter of the layout's dist1.X wide:
 * horizontal ones at each scale value of the assigned Y axis and vertical ones at each scale value
 * of the layout manager's X axis.
 */
using System.Drawing;

namespace IXRIRIO.IGfTV
{
    public class CGrid : IPaint
    {
        private Color m_color = Color.LightGray;
        public Color color
        {
            get { return m_color; }
            set { m_color = value; }
        }

        private bool m_bX = true;
        public bool X
        {
            get { return m_bX; }
            set { m_bX = value; }
        }

        private bool m_bY = true;
        public bool Y
        {
            get { return m_bY; }
            set { m_bY = value; }
        }

        /// <summary>
        /// Read without a null check whenever X is true, so it must be assigned before paint runs.
        /// </summary>
        private CYAxe m_YAxe;
        public CYAxe YAxe
        {
            get { return m_YAxe; }
            set { m_YAxe = value; }
        }

        public void paint(Graphics a_graphics, CLayoutManager a_LayoutManager, bool a_bPreview)
        {
            // grid
            Pen gridPen = new Pen(m_color, a_LayoutManager.dist1.X / 4);

            // X controls the horizontal lines, which come from the Y axis scales; Y controls the
            // vertical ones.
            if (m_bX)
            {
                foreach (double dValue in m_YAxe.scales)
                {
                    double dValue2 = dValue;
                    // Adding 0.5 before truncating rounds non-negative screen positions to the
                    // nearest pixel, so 12.6 becomes 13.
                    int y = (int)(m_YAxe.convertValueYToScreenY(dValue2) + 0.5f);
                    a_graphics.DrawLine(gridPen, a_LayoutManager.graphRect.Left, y, a_LayoutManager.graphRect.Right, y);
                }
            }

            if (m_bY)
            {
                foreach (double dValue in a_LayoutManager.XAxe.scales)
                {
                    double dValue2 = dValue;
                    int x = (int)(a_LayoutManager.XAxe.convertValueXToScreenX(dValue2) + 0.5f);
                    a_graphics.DrawLine(gridPen, x, a_LayoutManager.graphRect.Top, x, a_LayoutManager.graphRect.Bottom);
                }
            }

            gridPen.Dispose();
        }
    }
}
