/*
 * Two interop helpers. RECT turns a WPF Rect into integer edges, and COMStream exposes a .NET
 * Stream as a COM IStream. Read, Write, Seek, SetSize and Stat forward to the wrapped stream, and
 * every other IStream member throws NotSupportedException. The wrapper owns its stream and closes
 * it in Dispose or, failing that, in the finalizer.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows;
using System.Security;
using System.IO;

namespace WpfMelriraControl
{
    #region 矩形構造体
    public struct RECT
    {
        // 矩形
        public int left, top, right, bottom;

        /// <summary>
        /// Each coordinate is cast to int, which truncates toward zero. Example: 10.7 becomes 10
        /// and -0.5 becomes 0.
        /// </summary>
        public RECT(Rect rect)
        {
            this.top = (int)rect.Top;
            this.bottom = (int)rect.Bottom;
            this.left = (int)rect.Left;
            this.right = (int)rect.Right;
        }
    }
    #endregion // 矩形構造体

    #region IStreamラッパークラス
    /// <summary>
    /// Takes ownership of the stream passed to its constructor. Disposing the wrapper closes that
    /// stream.
    /// </summary>
    public sealed class COMStream : IStream, IDisposable
    {
        private const int STGTY_STREAM = 2;
        private const int STGM_WRITE = 1;
        private const int STGM_READWRITE = 2;

        /// <summary>
        /// Closes the wrapped stream if the wrapper is collected without Dispose being called.
        /// </summary>
        ~COMStream()
        {
            if (_stream != null)
            {
                _stream.Close();
                _stream.Dispose();
                _stream = null;
            }
        }

        /// <summary>
        /// Private, so a wrapper can be created only around a given stream.
        /// </summary>
        private COMStream()
        {
        }

        public COMStream(Stream sourceStream)
        {
            _stream = sourceStream;
        }

        public void Clone(out IStream ppstm)
        {
            throw new NotSupportedException();
        }

        public void Commit(int grfCommitFlags)
        {
            throw new NotSupportedException();
        }

        public void CopyTo(IStream pstm, long cb, IntPtr pcbRead, IntPtr pcbWritten)
        {
            throw new NotSupportedException();
        }

        public void LockRegion(long libOffset, long cb, int dwLockType)
        {
            throw new NotSupportedException();
        }

        [SecurityCritical]
        public void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            // The stream may return fewer bytes than cb, and 0 at the end. The count actually read
            // goes to pcbRead only when the caller supplied that pointer.
            int read = _stream.Read(pv, 0, cb);
            if (pcbRead != IntPtr.Zero)
            {
                Marshal.WriteInt32(pcbRead, read);
            }
        }

        public void Revert()
        {
            throw new NotSupportedException();
        }

        [SecurityCritical]
        public void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            // The direct cast works because the COM seek origins 0, 1 and 2 (set, current, end)
            // have the same values as SeekOrigin.Begin, Current and End.
            SeekOrigin seekOrigin = (SeekOrigin)dwOrigin;
            long position = _stream.Seek(dlibMove, seekOrigin);
            if (plibNewPosition != IntPtr.Zero)
            {
                Marshal.WriteInt64(plibNewPosition, position);
            }
        }

        public void SetSize(long libNewSize)
        {
            _stream.SetLength(libNewSize);
        }

        public void Stat(out System.Runtime.InteropServices.ComTypes.STATSTG pstatstg, int grfStatFlag)
        {
            pstatstg = new System.Runtime.InteropServices.ComTypes.STATSTG();
            pstatstg.type = STGTY_STREAM;

            // Only the type, size and mode are filled in, and the remaining STATSTG fields stay at
            // their defaults.
            pstatstg.cbSize = _stream.Length;

            //as we don't know the KSM (provided by application/system) used to
            //open this stream, we cannot pass back a valid grfMode.
            pstatstg.grfMode = 0;
            if (_stream.CanRead &&
                _stream.CanWrite)
            {
                pstatstg.grfMode |= STGM_READWRITE;
            }
            else if (_stream.CanWrite &&
                (_stream.CanRead == false))
            {
                pstatstg.grfMode |= STGM_WRITE;
            }
            // A read-only stream keeps mode 0, which is STGM_READ.
            else if (_stream.CanRead == false)
            {
                // A stream that can neither be read nor written has no mode to report, so Stat
                // fails with an IOException.
                throw new IOException();
            }
        }

        public void UnlockRegion(long libOffset, long cb, int dwLockType)
        {
            throw new NotSupportedException();
        }

        [SecurityCritical]
        public void Write(byte[] pv, int cb, IntPtr pcbWritten)
        {
            _stream.Write(pv, 0, cb);
            if (pcbWritten != IntPtr.Zero)
            {
                // Stream.Write either writes all cb bytes or throws, so cb is reported as the
                // count written.
                Marshal.WriteInt32(pcbWritten, cb);
            }
        }

        public void Dispose()
        {
            // The field is set to null after closing, so a second Dispose, or the finalizer after
            // Dispose, does nothing.
            if (_stream != null)
            {
                _stream.Close();
                _stream.Dispose();
                _stream = null;
            }
        }

        private Stream _stream = null;
    }
    #endregion // IStreamラッパークラス
}
