/*
 * A text fragment with a size step and a vertical position step relative to a base font. getRect
 * measures the fragment's rectangle at a given offset, using a temporary font when the size
 * differs.
 */
using System;
using System.Drawing;

namespace IXRIRIO.IGfTV
{
    public class CStringEx
    {
        string m_strText = "";
        int m_nPos = 0;
        int m_nSize = 0;
        public CStringEx(string a_strText, int a_nPos, int a_nSize)
        {
            m_strText = a_strText;
            m_nPos = a_nPos;
            m_nSize = a_nSize;
        }
        public string text { get { return m_strText; } set { m_strText = value; } }
        public int pos { get { return m_nPos; } set { m_nPos = value; } }
        public int size { get { return m_nSize; } set { m_nSize = value; } }
        public RectangleF getRect(Graphics a_graphics, Font a_Font, float a_fXOffset, float a_fYOffset)
        {
            Font font=a_Font;
            bool createNewFont = false;
            float fontSize;
            // Each negative step scales the size by 0.75 and each positive step by 1.25: -1 gives
            // 0.75 times the base size and 2 gives 1.5625 times. A temporary font is created and
            // disposed, and the caller's font is left alone.
            if (m_nSize != 0)
            {
                createNewFont = true;
                if (m_nSize < 0)
                {
                    fontSize = a_Font.Size * (float)Math.Pow(0.75, -m_nSize);
                }
                else
                {
                    fontSize = a_Font.Size * (float)Math.Pow(1.25, m_nSize);
                }
                font = new Font(a_Font.Name, fontSize, a_Font.Style);
            }
            // Half the font size converted from points to pixels. Example: 12 pt at 96 dpi gives
            // 16 px, so fHeight is 8 and pos 1 shifts the box down by 8. The box is then moved
            // left by fHeight/4 and narrowed by fHeight/2.
            float fHeight = font.Size / (72 / a_graphics.DpiY) / 2.0f;
            float Y = fHeight * m_nPos;
            SizeF sizef = a_graphics.MeasureString(m_strText, font);
            RectangleF rect = new RectangleF(a_fXOffset, a_fYOffset + Y, sizef.Width, sizef.Height);
            rect.X -= fHeight / 4.0f;
            rect.Width -= fHeight / 2.0f;

            if (createNewFont)
            {
                font.Dispose();
            }

            return rect;
        }
    }
}
