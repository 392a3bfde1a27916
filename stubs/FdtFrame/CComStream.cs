// Stand-in for the COM stream (IStream) an FDT frame application hands to a driver to save and load an instance:
// a stream over a byte buffer, kept in a file by the frame.
using System;
using System.IO;
using System.Runtime.InteropServices;
using STATSTG = System.Runtime.InteropServices.STATSTG;

namespace FdtFrame
{
    /// <summary>
    /// Imitates a COM stream as a MemoryStream that starts at position zero over the given bytes.
    /// </summary>
    public class CComStream : UCOMIStream
    {
        private readonly MemoryStream m_Stream;

        public CComStream(byte[] aContents)
        {
            m_Stream = new MemoryStream();
            m_Stream.Write(aContents, 0, aContents.Length);
            m_Stream.Position = 0;
        }

        public byte[] ToArray()
        {
            return m_Stream.ToArray();
        }

        public void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            int read = m_Stream.Read(pv, 0, cb);
            if (pcbRead != IntPtr.Zero)
                Marshal.WriteInt32(pcbRead, read);
        }

        public void Write(byte[] pv, int cb, IntPtr pcbWritten)
        {
            m_Stream.Write(pv, 0, cb);
            if (pcbWritten != IntPtr.Zero)
                Marshal.WriteInt32(pcbWritten, cb);
        }

        public void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            long position = m_Stream.Seek(dlibMove, (SeekOrigin)dwOrigin);
            if (plibNewPosition != IntPtr.Zero)
                Marshal.WriteInt64(plibNewPosition, position);
        }

        public void Stat(out STATSTG pstatstg, int grfStatFlag)
        {
            pstatstg = new STATSTG { cbSize = m_Stream.Length, type = 2 };
        }

        public void SetSize(long libNewSize) { m_Stream.SetLength(libNewSize); }
        public void CopyTo(UCOMIStream pstm, long cb, IntPtr pcbRead, IntPtr pcbWritten) { throw new NotSupportedException(); }
        public void Commit(int grfCommitFlags) { }
        public void Revert() { }
        public void LockRegion(long libOffset, long cb, int dwLockType) { }
        public void UnlockRegion(long libOffset, long cb, int dwLockType) { }
        /// <summary>
        /// Unlike IStream::Clone, which shares the data and the seek position, this clone copies
        /// the bytes and starts at zero.
        /// </summary>
        public void Clone(out UCOMIStream ppstm) { ppstm = new CComStream(ToArray()); }
    }
}
