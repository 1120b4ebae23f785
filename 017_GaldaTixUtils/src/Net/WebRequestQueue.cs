/*
 * Sends a list of HTTP requests one after another. Each URI and body is filled from a string
 * template whose values come from the shared Variables dictionary at send time. Because each
 * callback receives that same dictionary, a response can store values that later requests in the
 * list read. ExecuteQueue walks the list through NextInvoke, pausing RequestPeriodMSec after each
 * request when it is positive. A WebException either stops the run or, when crashOnWebException is
 * false, is logged and the next request follows.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;

namespace GaldaTix.Utils.Net
{
    public class WebRequestQueue
    {
        public const RequestMethod DefaultMethod = RequestMethod.POST;
        public const string DefaultContentType = "application/x-www-form-urlencoded";

        public int CurrentRequestIndex { get; private set; }

        /// <summary>
        /// Without arguments, the queue stops on a WebException. Every constructor ends in the
        /// two-argument one.
        /// </summary>
        public WebRequestQueue(DebugLog debugLog = null)
            : this(true, debugLog)
        {
        }

        public WebRequestQueue(bool crashOnWebException)
            : this(crashOnWebException, null)
        {
        }

        public WebRequestQueue(bool crashOnWebException, DebugLog debugLog)
        {
            _debugLog = debugLog;
            _crashOnWebException = crashOnWebException;
        }

        public void AddRequest(Request request)
        {
            Requests.Add(request);
        }

        public void ExecuteQueue()
        {
            // Starts at -1 because NextInvoke increments before reading. With two requests, the
            // calls use index 0, then 1, and the third call returns false.
            CurrentRequestIndex = -1;
            
            while (NextInvoke())
            {
                // The pause also follows the last request, because the sleep runs after every true
                // return.
                if (RequestPeriodMSec > 0)
                {
                    Thread.Sleep(RequestPeriodMSec);
                }
            }
        }

        /// <summary>
        /// Write message to the debug log, if any
        /// </summary>
        private void WriteLogMessage(string messageTemplate, params object[] par)
        {
            if (_debugLog == null)
                return;

            _debugLog.Print(messageTemplate, par);

        }

        #region Request execution

        /// <summary>
        /// Only WebException is caught. Other failures, such as a malformed URI or a missing
        /// variable, leave ExecuteQueue with CurrentRequestIndex still pointing at the failing
        /// request.
        /// </summary>
        bool NextInvoke()
        {
            CurrentRequestIndex++;
            if (CurrentRequestIndex >= Requests.Count)
            {
                return false;
            }

            var curRequest = Requests[CurrentRequestIndex];
            var uri = TemplateToString(curRequest.UriTemplate);
            var data = TemplateToString(curRequest.DataTemplate);
            try
            {
                SendRequest(uri, data, curRequest.Callback, curRequest.ContentType, curRequest.Method);
            }
            catch (WebException ex)
            {
                if (_crashOnWebException)
                {
                    throw;
                }
                if (
                    _debugLog != null
                    )
                {
                    _debugLog.PrintException(ex, string.Format("Request:{0}; Data:{1}", uri, data));
                }

            }
            return true;
        }

        /// <summary>
        /// With VariableNames null, the template is returned as is, without string.Format, so any
        /// braces in it stay literal. Otherwise each name is looked up in Variables in order and
        /// fills {0}, {1} and so on. For example, "id={0}&amp;n={1}" with names a and b, where a is
        /// "x" and b is 2, gives "id=x&amp;n=2". A missing name is logged and its exception
        /// rethrown.
        /// </summary>
        public string TemplateToString(StringTemplate template)
        {
            if (template == null)
            {
                return "";
            }
            if (template.VariableNames == null)
            {
                return template.Template;
            }

            var values = new List<object>();
            foreach (var varName in template.VariableNames)
            {
                try
                {
                    values.Add(Variables[varName]);
                }
                catch (Exception)
                {
                    WriteLogMessage("Exception getting value of Variable: {0}", varName);
                    throw;
                }
            }
            return string.Format(template.Template, values.ToArray());
        }

        void SendRequest(string uri, string data, ResponseRecievedCallback callback, string contentType = DefaultContentType, RequestMethod method = DefaultMethod)
        {
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(new Uri(uri));

            httpWebRequest.Method = method.ToString();

            httpWebRequest.ContentType = contentType;

            // A body is written only for non-empty data, as UTF-8 bytes, with ContentLength set
            // before the request stream is opened.
            if (!String.IsNullOrEmpty(data))
            {
                var bytes = System.Text.Encoding.UTF8.GetBytes(data);
                httpWebRequest.ContentLength = bytes.Length;

                using (var stream = httpWebRequest.GetRequestStream())
                {
                    stream.Write(bytes, 0, bytes.Length);
                }
            }

            using (var httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse())
            {
                // The callback runs while the response is open, and the response is disposed right
                // after, so the callback must read what it needs now.
                callback.Invoke(httpWebResponse, Variables);
            }

        }

        public Dictionary<string, object> Variables = new Dictionary<string, object>();
        public List<Request> Requests = new List<Request>();

        public int RequestPeriodMSec;

        private readonly DebugLog _debugLog;


        /// <summary>
        /// The initializer is always overwritten, since every constructor reaches the one that
        /// assigns this field.
        /// </summary>
        private readonly bool _crashOnWebException = true;

        #endregion
    }

    public class Request
    {
        public StringTemplate UriTemplate;
        public StringTemplate DataTemplate;
        public ResponseRecievedCallback Callback;
        public string ContentType = WebRequestQueue.DefaultContentType;
        public RequestMethod Method = WebRequestQueue.DefaultMethod;
    }

    /// <summary>
    /// Template is a composite format string, and VariableNames lists, in placeholder order, the
    /// Variables keys that fill it.
    /// </summary>
    public class StringTemplate
    {
        public string Template;
        public string[] VariableNames;
    }

}
