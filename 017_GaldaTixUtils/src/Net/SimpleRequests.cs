/*
 * Sends a GET to the given URI and returns the body as a string, or null if the response has no
 * stream.
 */
using System;
using System.IO;
using System.Net;

namespace GaldaTix.Utils.Net
{
    public static class SimpleRequests
    {
        public static string SendSimpleGetRequest(Uri uri)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(uri);

            httpWebRequest.Method = "GET";

            httpWebRequest.ContentType = "application/x-www-form-urlencoded";

            // Status codes that GetResponse treats as errors surface here as WebException. The
            // response is disposed after reading.
            using (var httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                using (var stream = httpWebResponse.GetResponseStream())
                {
                    if (stream == null)
                    {
                        return null;
                    }

                    using (var sr = new StreamReader(stream))
                    {
                        return sr.ReadToEnd();
                    }                    
                }
            }
        }
    }
}
