/*
 * Reads the whole body of a response as a string, or returns null when the response gives no
 * stream. The response itself stays open for the caller to dispose.
 */
using System.IO;
using System.Net;

namespace GaldaTix.Utils.Net
{
    static public class RequestUtils
    {
        public static string ReadResponseAsString(HttpWebResponse response)
        {
            using (var stream = response.GetResponseStream())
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
