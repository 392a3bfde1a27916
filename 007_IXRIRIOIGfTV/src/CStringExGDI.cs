/*
 * Measures and draws text on one Graphics, breaking lines at '\n' or '¶' and wrapping at spaces
 * when a width limit applies. getStringWidth, getStringHeight and drawString all split through
 * getLines, so measured sizes match the drawn lines. The Graphics belongs to the caller and is not
 * disposed here.
 */
using System;
using System.Collections;
using System.Drawing;

namespace IXRIRIO.IGfTV
{
    /// <summary>
    /// Misst und zeichnet Texte auf einem Graphics: Zeilenumbrueche ('\n' oder '¶') und
    /// Umbruch an Wortgrenzen bei begrenzter Breite; jede Zeile ist ein CStringEx.
    /// </summary>
    public class CStringExGDI
    {
        Graphics m_graphics;
        public CStringExGDI(Graphics a_graphics)
        {
            m_graphics = a_graphics;
        }

        /// <summary>
        /// Zerlegt den Text in Zeilen, die nicht breiter als a_fMaxWidth sind (ein einzelnes Wort wird nicht getrennt).
        /// </summary>
        private CStringEx[] getLines(string a_strText, Font a_Font, float a_fMaxWidth)
        {
            ArrayList lines = new ArrayList();
            // Dropping '\r' makes "\r\n" count as a single break.
            foreach (string strLine in a_strText.Replace("\r", "").Split('\n', '¶'))
            {
                CStringEx line = new CStringEx("", 0, 0);
                foreach (string strWord in strLine.Split(' '))
                {
                    string strOld = line.text;
                    line.text = strOld == "" ? strWord : strOld + " " + strWord;
                    // A word that makes the line too wide closes the line without it and starts
                    // the next one; a lone word wider than the limit stays whole. If "aa bb" fits
                    // and "aa bb cc" does not, the lines are "aa bb" and "cc".
                    if (strOld != "" && line.getRect(m_graphics, a_Font, 0, 0).Width > a_fMaxWidth)
                    {
                        line.text = strOld;
                        lines.Add(line);
                        line = new CStringEx(strWord, 0, 0);
                    }
                }
                // Every source line adds an entry, even an empty one, so blank lines add height.
                lines.Add(line);
            }
            return (CStringEx[])lines.ToArray(typeof(CStringEx));
        }

        public float getStringWidth(string a_strText, Font a_Font)
        {
            float fWidth = 0;
            // float.MaxValue turns wrapping off, so this is the width of the widest explicit line.
            foreach (CStringEx line in getLines(a_strText, a_Font, float.MaxValue))
            {
                fWidth = Math.Max(fWidth, line.getRect(m_graphics, a_Font, 0, 0).Width);
            }
            return fWidth;
        }

        public float getStringHeight(string a_strText, Font a_Font, float a_fMaxWidth)
        {
            float fHeight = 0;
            foreach (CStringEx line in getLines(a_strText, a_Font, a_fMaxWidth))
            {
                fHeight += line.getRect(m_graphics, a_Font, 0, 0).Height;
            }
            return fHeight;
        }

        public void drawString(string a_strText, Font a_Font, Color a_color, RectangleF a_rect, StringFormat a_format)
        {
            float fMaxWidth = a_rect.Width;
            if ((a_format.FormatFlags & StringFormatFlags.NoWrap) != 0)
            {
                fMaxWidth = float.MaxValue;
            }
            CStringEx[] lines = getLines(a_strText, a_Font, fMaxWidth);
            float fY = a_rect.Top;
            // Center adds half the spare height and Far all of it: a 30-pixel box holding 20
            // pixels of text starts centered text 5 pixels lower.
            float fHeight = getStringHeight(a_strText, a_Font, fMaxWidth);
            if (a_format.LineAlignment == StringAlignment.Center) fY += (a_rect.Height - fHeight) / 2f;
            if (a_format.LineAlignment == StringAlignment.Far) fY += a_rect.Height - fHeight;

            Region oldClip = m_graphics.Clip;
            // the run's box leaves out the text's padding: the clip leaves it in
            RectangleF clipRect = a_rect;
            clipRect.Inflate(-new CStringEx("", 0, 0).getRect(m_graphics, a_Font, 0, 0).X, 0);
            // Intersect keeps any clip already set; the previous clip is put back after drawing.
            m_graphics.SetClip(clipRect, System.Drawing.Drawing2D.CombineMode.Intersect);
            Brush brush = new SolidBrush(a_color);
            foreach (CStringEx line in lines)
            {
                RectangleF rect = line.getRect(m_graphics, a_Font, 0, fY);
                float fX = a_rect.Left;
                if (a_format.Alignment == StringAlignment.Center) fX += (a_rect.Width - rect.Width) / 2f;
                if (a_format.Alignment == StringAlignment.Far) fX += a_rect.Width - rect.Width;
                // Adding rect.X places the glyphs where the measured box was aligned; lines stack
                // by their own heights.
                m_graphics.DrawString(line.text, a_Font, brush, fX + rect.X, rect.Y);
                fY += rect.Height;
            }
            brush.Dispose();
            m_graphics.Clip = oldClip;
            oldClip.Dispose();
        }
    }
}
