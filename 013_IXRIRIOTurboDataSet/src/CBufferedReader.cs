using System;
using System.Text;
using System.IO;

namespace IXRIRIO.TurboDataSet
{
    /// <summary>
    /// A class to read data out of the input stream with a very large reading buffer.
    /// </summary>
    internal class CBufferedReader
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="a_reader">The input stream.</param>
        public CBufferedReader(TextReader a_reader)
        {
            m_textReader = a_reader;
        }

        /// <summary>
        /// Read the next BUFFER_SIZE bytes into the buffer.
        /// </summary>
        /// <returns></returns>
        private bool loadAddBytes()
        {
            int l = m_textReader.ReadBlock(m_Chars, 0, m_Chars.Length);
            m_sb.Append(m_Chars, 0, l);
            return l > 0;
        }

        /// <summary>
        /// Invalidates all data in the internal buffer before position a_nPos.
        /// </summary>
        /// <param name="a_nPos"></param>
        public void invalid(int a_nPos)
        {
            int nIndex = a_nPos - m_nOffset;
            if (nIndex > m_Chars.Length)
            {
                m_sb.Remove(0, m_Chars.Length);
                m_nOffset += m_Chars.Length;
            }
        }

        /// <summary>
        /// Like the string substring method, but call-by-reference.
        /// </summary>
        /// <param name="a_nStartIndex"></param>
        /// <param name="a_nCount"></param>
        /// <returns></returns>
        public string Substring(int a_nStartIndex, int a_nCount)
        {
            int nIndex = a_nStartIndex - m_nOffset;
            while (nIndex + a_nCount > m_sb.Length)
            {
                if (!loadAddBytes())
                    break;
            }
            return m_sb.ToString(nIndex, a_nCount);
        }

        /// <summary>
        /// Lik the string indexOf method, but without a memory leak.
        /// </summary>
        /// <param name="a_Char"></param>
        /// <param name="a_nStartPos"></param>
        /// <returns></returns>
        public int IndexOf(Char a_Char, int a_nStartPos)
        {
            int nPos = a_nStartPos - m_nOffset;
            do
            {
                for (int nMax = m_sb.Length; nPos < nMax; ++nPos)
                {
                    if (m_sb[nPos] == a_Char)
                        return nPos + m_nOffset;
                }
            } while (loadAddBytes());

            return -1;
        }

        /// <summary>
        /// Internal TextReader buffer.
        /// </summary>
        private TextReader m_textReader;

        /// <summary>
        /// Stored data.
        /// </summary>
        private int m_nOffset = 0;
        private StringBuilder m_sb = new StringBuilder(1024 * 64);
        // or 64 KBytes of string (128 KBytes!)
        private Char[] m_Chars = new Char[1024 * 32];
    }
}
