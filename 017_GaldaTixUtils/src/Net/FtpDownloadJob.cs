/*
 * Downloads the file at FtpUri to LocalFile with the job's credential, creating or truncating the
 * local file. Cancellation is checked before the request, after the response arrives, and by
 * CopyStream, which receives the job itself. Each of these paths yields FtpJobResult(true).
 */
using System;
using System.Net;

namespace GaldaTix.Utils.Net
{
    internal sealed class FtpDownloadJob : FtpJob
    {
        internal FtpDownloadJob(Uri ftpUri, string localFile, NetworkCredential credential, FtpJobCompleted completed) : base(ftpUri, localFile, credential, completed)
        {
        }

        protected override FtpJobResult Execute()
        {
            if (IsCanceled)
            {
                return new FtpJobResult(true);
            }

            var result = new FtpJobResult();

            using (var response = FtpUtils.CreateFtpWebRequest(FtpUri, WebRequestMethods.Ftp.DownloadFile, Credential).GetResponse())
            {
                try
                {
                    if (IsCanceled)
                    {
                        return new FtpJobResult(true);
                    }

                    using (var stream = response.GetResponseStream())
                    {
                        using (var fileStream = System.IO.File.Open(LocalFile, System.IO.FileMode.Create, System.IO.FileAccess.Write))
                        {
                            if (!FtpUtils.CopyStream(stream, fileStream, this))
                                result = new FtpJobResult(true);
                            fileStream.Close();
                        }
                        stream.Close();
                    }
                }
                finally
                {
                    // Also closes the response when the early return is taken or the copy throws.
                    response.Close();
                }
            }

            return result;
        }
    }
}
