/*
 * Wraps a message in a Win32Exception that carries the fixed code 1359, reported by both ErrorCode
 * and DecodeException, and maps license error codes to readable texts.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace CBFS_Filter
{
    [Serializable]
    public class ECBFSFilterError : Win32Exception, IDisposable
    {
        /// <summary>
        /// Assigned only here, so every instance reports 1359 whatever its message.
        /// </summary>
        private int mErrorCode = 1359;

        public override int ErrorCode
        {
            get
            {
                return mErrorCode;
            }
        }

        public ECBFSFilterError(string Message)
            : base(1359, Message)
        {
        }

        private void ReleaseManaged()
        {
        }

        /// <summary>
        /// Returns only the message text, without the type name and stack trace of the default
        /// string.
        /// </summary>
        public override string ToString()
        {
            return Message;
        }

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                ReleaseManaged();
            }
        }

        public int DecodeException()
        {
            return mErrorCode;
        }

        /// <summary>
        /// Codes 7002, 7049, 7055 and 7056 get the license texts below; any other code gets the
        /// system message that Win32Exception looks up for it.
        /// </summary>
        private static string GetMessageFromErrorCode(int ErrorCode)
        {
            return ErrorCode switch
            {
                7002 => errInvalidData,
                7049 => errProductID,
                7055 => errInvalidKey,
                7056 => errExpired,
                _ => new Win32Exception(ErrorCode).Message,
            };
        }

        public void Dispose()
        {
            Dispose(disposing: true);
            // Called after disposal so the runtime skips any finalizer for this object.
            GC.SuppressFinalize(this);
        }

        private static string errInvalidKey = "Not valid license key";

        private static string errExpired = "Your license key is expired";

        private static string errProductID = "License key is used with not proper product";

        private static string errInvalidData = "License key missing some information";
    }
}
