using System;
using System.IO;

namespace IXRIRIO.TurboDataSet
{
    /// <summary>
    /// A BinaryReader that can leave its stream open when it is closed.
    /// </summary>
    internal class MyBinaryReader : BinaryReader
    {
        /// <param name="a_Stream">The input stream.</param>
        /// <param name="a_bCloseStream">Close the stream with the reader.</param>
        public MyBinaryReader(Stream a_Stream, bool a_bCloseStream)
            : base(a_Stream)
        {
            m_bCloseStream = a_bCloseStream;
        }

        protected override void Dispose(bool disposing)
        {
            if (m_bCloseStream)
                base.Dispose(disposing);
        }

        private bool m_bCloseStream;
    }
}
