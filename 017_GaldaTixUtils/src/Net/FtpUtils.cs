/*
 * Helpers for FTP jobs: building a request for a URI and method, and copying a stream in 4096-byte
 * chunks while polling the job for cancellation.
 */
using System;
using System.IO;
using System.Net;

namespace GaldaTix.Utils.Net
{
    internal static class FtpUtils
    {
        private const int BufferSize = 4096;

        /// <summary>
        /// Скопировать данные из одного потока в другой.
        /// </summary>
        /// <returns>
        /// <b>True</b> если вызов был успешен, <b>False</b> если вызов был отменен.
        /// </returns>
        public static bool CopyStream(Stream srcStream, Stream dstStream, FtpJob ftpJob)
        {
            var buffer = new byte[BufferSize];
            var size = srcStream.Read(buffer, 0, BufferSize);
            while (size != 0)
            {
                // Cancellation is checked after each read and before its write, so a canceled copy
                // drops the chunk just read. A 10000-byte source is written as 4096, 4096 and 1808
                // bytes; an empty source returns true without a check.
                if (ftpJob.IsCanceled)
                    return false;

                dstStream.Write(buffer, 0, size);
                size = srcStream.Read(buffer, 0, BufferSize);
            }

            return true;
        }

        public static FtpWebRequest CreateFtpWebRequest(Uri ftpUri, string method, NetworkCredential credential)
        {
            var ftpRequest = (FtpWebRequest) WebRequest.Create(ftpUri);
            ftpRequest.Method = method;
            ftpRequest.Credentials = credential;
            return ftpRequest;
        }
    }
}
