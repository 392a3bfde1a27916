/*
 * Draws a graph as connected line segments or as a curve with tension, with optional dash patterns
 * and point markers. paint converts the visible points to screen coordinates through the X axis
 * and the graph's own Y axis, splitting them into runs wherever a point is marked invisible.
 * drawLines thins each run where points crowd closer than a threshold in X, then draws straight
 * segments clipped to the plot or a curve clipped by region, and finally the markers. In
 * data-logger mode, paint first narrows the points to those around the X axis's current range.
 */
using System;
using System.Collections;
using System.Drawing;

namespace IXRIRIO.IGfTV
{
    public class CLineGraph : CGraph
    {
        TDrawPointStyles m_drawPointStyle = TDrawPointStyles.None;

        TDashStyle m_dashStyle = TDashStyle.Solid;
        float m_fTension = 0.0f;

        bool m_bDataLogger = false;
        public bool dataLogger
        {
            get { return m_bDataLogger; }
            set { m_bDataLogger = value; }
        }

        /// <summary>
        /// Only values above 1 are rejected with an ArgumentException. A tension of 0 means
        /// straight segments.
        /// </summary>
        public float tension
        {
            get { return m_fTension; }
            set
            {
                if (value > 1.0f)
                {
                    throw(new ArgumentException("Tension >1"));
                }
                m_fTension = value;
            }
        }
        public TDashStyle dashStyle { get { return m_dashStyle; } set { m_dashStyle = value; } }
        public TDrawPointStyles drawPointStyle { get { return m_drawPointStyle; } set { m_drawPointStyle = value; } }

        /// <summary>
        /// Pen width is a quarter of dist1.Y, and the colour is grey when the graph is hidden. Dash
        /// patterns are only set outside preview and are measured in multiples of the pen width, so
        /// Dot is 1 on and 2 off. The caller must dispose the pen.
        /// </summary>
        public override Pen createPen(bool a_bPreview, CLayoutManager a_LayoutManager)
        {
            Pen tmpPen;
            if (m_bVisible)
            {
                tmpPen = new Pen(m_color, a_LayoutManager.dist1.Y / 4);
            }
            else
            {
                tmpPen = new Pen(SystemColors.GrayText, a_LayoutManager.dist1.Y / 4);
            }
            if (!a_bPreview)
            {
                switch (m_dashStyle)
                {
                    case TDashStyle.Solid: break;
                    case TDashStyle.Dot: tmpPen.DashPattern = new float[] { 1.0f, 2.0f }; break;
                    case TDashStyle.Dash: tmpPen.DashPattern = new float[] { 4.0f, 4.0f }; break;
                }
            }
            return tmpPen;

        }

        public override void paint(Graphics a_graphics, CLayoutManager a_LayoutManager, bool a_bPreview)
        {

            // Fewer than two points draw nothing.
            if (m_points.Count < 2)
            {
                return;
            }

            CXAxe xaxe = a_LayoutManager.XAxe;

            int visiblePointIndexMin = 0;
            int visiblePointIndexMax = m_points.Count;
            ArrayList drawPoints = new ArrayList(m_points.Count);

            // Assumes points are sorted by ascending X. Example: X values 0..5 with range
            // 1.5..3.5. The lower loop stops at index 2 and steps back to 1, and the upper loop
            // stops at index 3 and steps forward to exclusive bound 5. That keeps X 1..4, one
            // point beyond each side, so lines reach the plot edges. Both loop guards keep at
            // least one point.
            if (m_bDataLogger)
            {
                bool foundLower = false;
                while (((CGraphPoint)m_points[visiblePointIndexMin]).X < xaxe.currentMin && visiblePointIndexMin < visiblePointIndexMax - 1)
                {
                    visiblePointIndexMin++;
                    foundLower = true;
                }

                if (foundLower)
                {
                    visiblePointIndexMin--;
                }

                bool foundUpper = false;
                while (((CGraphPoint)m_points[visiblePointIndexMax - 1]).X > xaxe.currentMax && visiblePointIndexMin < visiblePointIndexMax - 1)
                {
                    visiblePointIndexMax--;
                    foundUpper = true;
                }
                if (foundUpper)
                {
                    visiblePointIndexMax++;
                }
            }


            for (int i = visiblePointIndexMin; i < visiblePointIndexMax; i++)
            {
                // An invisible point ends the current run: the collected points are drawn and
                // cleared, so no line bridges the gap.
                if (((CGraphPoint)m_points[i]).bVisible)
                {
                    float fX = xaxe.convertValueXToScreenX(((CGraphPoint)m_points[i]).X);
                    float fY = m_YAxe.convertValueYToScreenY(((CGraphPoint)m_points[i]).Y);
                    drawPoints.Add(new PointF(fX, fY));
                }
                else // Unterbrechung
                {
                    drawLines(a_graphics, a_LayoutManager
                        , (PointF[])drawPoints.ToArray(typeof(PointF))
                        , a_bPreview);

                    drawPoints.Clear();
                }
            }

            drawLines(a_graphics, a_LayoutManager
                   , (PointF[])drawPoints.ToArray(typeof(PointF))
                   , a_bPreview);
             
        }

        /// <summary>
        /// Points whose X lies within the threshold of a group's first point collapse into that
        /// first point, the points with the smallest and largest screen Y, and the point that ends
        /// the group. Example with threshold 2: X values 10, 10.5, 11, 11.8, 15 keep 10, the
        /// smallest and largest Y among them, and 15. Extremes equal to the first or ending point
        /// are not added twice.
        /// </summary>
        private void drawLines(Graphics a_graphics, CLayoutManager a_LayoutManager, PointF[] a_points, bool a_bPreview)
        {
            ArrayList newPoints = new ArrayList(a_points.Length);
            int i = 0;
            bool foundLine = false;
            float thresHold = a_LayoutManager.dist1.X / 2.0f;
            // The threshold is half of dist1.X normally and all of dist1.X in preview, which thins
            // more.
            if (a_bPreview) thresHold = a_LayoutManager.dist1.X;

            PointF firstPoint = new PointF(0, 0);
            PointF maxY = new PointF(0, 0);
            PointF minY = new PointF(0, 0);

            for (; i < a_points.Length; i++)
            {
                if (foundLine)
                {
                    if (a_points[i].Y > maxY.Y)
                    {
                        maxY = a_points[i];
                    }
                    if (a_points[i].Y < minY.Y)
                    {
                        minY = a_points[i];
                    }
                    float diffX = a_points[i].X - firstPoint.X;
                    if (diffX < 0) diffX = -diffX;
                    // A group ends at the first point at least the threshold away from its first
                    // point, or at the last point of the array.
                    if (diffX >= thresHold || i == a_points.Length - 1)
                    {
                        foundLine = false;
                        newPoints.Add(firstPoint);
                        if (minY != firstPoint && minY != a_points[i]) newPoints.Add(minY);
                        if (maxY != firstPoint && maxY != a_points[i]) newPoints.Add(maxY);
                        newPoints.Add(a_points[i]); // Last Point
                    }
                }
                else if (i == a_points.Length - 1)
                {
                    newPoints.Add(a_points[i]);
                }
                else
                {
                    float diffX = a_points[i + 1].X - a_points[i].X;
                    if (diffX < 0) diffX = -diffX;
                    if (diffX < thresHold)
                    {
                        firstPoint = a_points[i];
                        minY = a_points[i];
                        maxY = a_points[i];
                        foundLine = true;
                    }
                    else
                    {
                        newPoints.Add(a_points[i]);
                    }
                }
            }

            

            PointF[] pointArray = (PointF[])newPoints.ToArray(typeof(PointF));

            Pen tmpPen = createPen(a_bPreview, a_LayoutManager);

            // Straight segments are used when tension is 0 or in preview. Each segment is clipped
            // on copies of its endpoints, so pointArray stays unchanged for the markers below.
            if (pointArray.Length >= 2)
            {
                if (m_fTension == 0.0 || a_bPreview)
                {
                    for (int j = 0; j < pointArray.Length-1; j++)
                    {
                        PointF point0 = pointArray[j];
                        PointF point1 = pointArray[j+1];
                        if (lineHasVisibleParts(ref point0, ref point1, a_LayoutManager.graphRect))
                        {
                            a_graphics.DrawLine(tmpPen, point0, point1);
                        }
                    }
                }
                else
                {
                    // ResetClip removes any clip region, including one the caller may have set.
                    a_graphics.SetClip(a_LayoutManager.graphRect);
                    a_graphics.DrawCurve(tmpPen, pointArray, m_fTension);
                    a_graphics.ResetClip();
                }
            }
            // Markers are drawn only outside preview, and only for points inside or on the plot
            // border, always in the graph's own colour.
            if (!a_bPreview)
            {
                foreach (PointF point in pointArray)
                {
                    if (CLayoutManager.rectangleContains(a_LayoutManager.graphRect, point))
                    {
                        CDrawPoint.drawPoint(a_graphics, point
                        , a_LayoutManager, m_color, m_drawPointStyle);
                    }
                }
            }
            tmpPen.Dispose();
        }

        /// <summary>
        /// Decides whether the segment touches the rectangle and, if so, clips its endpoints onto
        /// the rectangle's edges through the refs. It works with the line y = m·x + n. A vertical
        /// segment uses float.Epsilon as the X difference, which gives a huge slope.
        /// </summary>
        private bool lineHasVisibleParts(ref PointF a_p1, ref PointF a_p2, RectangleF a_Rect)
        {
            RectangleF p12Rect= new RectangleF(
                Math.Min(a_p1.X, a_p2.X), 
                Math.Min(a_p1.Y, a_p2.Y), 
                Math.Abs(a_p2.X-a_p1.X), 
                Math.Abs(a_p2.Y-a_p1.Y));

            // Quick rejection when the segments's bounding box does not overlap the rectangle.
            if (! CLayoutManager.rectangleIntersectsWith(a_Rect, p12Rect))
            {
                return false;
            }

            bool p1In = CLayoutManager.rectangleContains(a_Rect, a_p1);
            bool p2In = CLayoutManager.rectangleContains(a_Rect, a_p2);
            if (p1In)
            {
                if (p2In)
                {
                    return true;
                }
            }
            bool intersect = false;
            if (p1In || p2In) intersect = true;

            float nenner = a_p2.X - a_p1.X;
            if (nenner == 0) nenner = float.Epsilon;
            float zaehler = a_p2.Y - a_p1.Y;
            float m = zaehler / nenner; // Steigung
            float n = a_p1.Y - m * a_p1.X;

            // When neither endpoint is inside, each corner is projected perpendicularly onto the
            // infinite line. The segment counts as visible if one of those feet lies inside or on
            // the rectangle.
            if (!intersect)
            {
                // Schnittpunkt best. durch Projektion vom Pt. auf Gerade
                PointF[] cornerPoints = new PointF[]
                {
                    new PointF(a_Rect.Left, a_Rect.Top)
                    , new PointF(a_Rect.Right, a_Rect.Top)
                    , new PointF(a_Rect.Right, a_Rect.Bottom)
                    , new PointF(a_Rect.Left, a_Rect.Bottom)
                };
                foreach (PointF point in cornerPoints)
                {
                    // Erst Orthog. und dann intersect
                    if (m == 0) m = float.Epsilon;
                    float mOrtho = -1 / m; 
                    float nOrtho = point.Y - mOrtho * point.X;
                    float denom = m-mOrtho;
                    if (denom == 0) denom = float.Epsilon;
                    float intersectX = (nOrtho - n)/denom;
                    float intersectY = intersectX * m + n;
                    if (CLayoutManager.rectangleContains(a_Rect, intersectX, intersectY))
                    {
                        intersect = true;
                        break;
                    }
                }
            }

            if (!intersect) return false;

            // Endpoints are moved along the slope onto the right and left edges first, then onto
            // the top and bottom. Example: p1 = (-10,0), p2 = (10,20) with rectangle (0,0,100,100)
            // give m = 1, and p1 moves to (0,10).
            if (a_p1.X > a_Rect.Right)
            {
                float diffX = a_p1.X - a_Rect.Right;
                a_p1.Y = a_p1.Y - m * diffX;
                a_p1.X = a_Rect.Right;
            }
            if (a_p2.X > a_Rect.Right)
            {
                float diffX = a_p2.X - a_Rect.Right;
                a_p2.Y = a_p2.Y - m * diffX;
                a_p2.X = a_Rect.Right;
            }

            if (a_p1.X < a_Rect.Left)
            {
                float diffX = a_Rect.Left - a_p1.X;
                a_p1.Y = a_p1.Y + m * diffX;
                a_p1.X = a_Rect.Left;
            }
            if (a_p2.X < a_Rect.Left)
            {
                float diffX = a_Rect.Left - a_p2.X;
                a_p2.Y = a_p2.Y + m * diffX;
                a_p2.X = a_Rect.Left;
            }


            if (a_p1.Y < a_Rect.Top)
            {
                float diffY = a_Rect.Top - a_p1.Y;
                a_p1.X = a_p1.X + diffY / m;
                a_p1.Y = a_Rect.Top;
            }
            if (a_p2.Y < a_Rect.Top)
            {
                float diffY = a_Rect.Top - a_p2.Y;
                a_p2.X = a_p2.X + diffY / m;
                a_p2.Y = a_Rect.Top;
            }


            if (a_p1.Y > a_Rect.Bottom)
            {
                float diffY = a_p1.Y - a_Rect.Bottom;
                a_p1.X = a_p1.X - diffY / m;
                a_p1.Y = a_Rect.Bottom;
            }
            if (a_p2.Y > a_Rect.Bottom)
            {
                float diffY = a_p2.Y - a_Rect.Bottom;
                a_p2.X = a_p2.X - diffY / m;
                a_p2.Y = a_Rect.Bottom;
            }        
                        

            return true;
        }

       
    }
}
