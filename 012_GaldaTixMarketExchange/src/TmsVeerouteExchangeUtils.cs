/*
 * Exchanges data in both directions between the database and a remote routing service over its
 * REST API. Each public entry point builds a WebRequestQueue whose first request opens a session
 * and stores sessionID in the queue's shared variables. Later requests fill that ID into their URI
 * or body templates, and follow-up queues built inside callbacks reuse the same variables
 * dictionary instead of logging in again. Response callbacks pass the raw XML to stored
 * procedures: order logs, orders with zones per area of control (with photo attachments downloaded
 * under an impersonated Windows account), scheduling zones, schedules, and the results of
 * exporting orders, routes or deleted orders. Static fields hold the cached response folder and
 * two timestamps that throttle saving of order-log responses and reloading of the previous day,
 * and they persist across calls in the process.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Security.Authentication;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Xml;
using GaldaTix.Utils;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Data;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.FileSystem;
using GaldaTix.Utils.MarketExchange;
using GaldaTix.Utils.Net;

namespace GaldaTix.MarketExchange
{
    /// <summary>
    /// Класс содержит реализацию обмена данными с сервисом трекинга Veeroute
    /// https://rlo.veeroute.pro/doc/rest-api/
    /// https://drive.veeroute.ru/
    /// </summary>
    public static partial class TmsVeerouteExchangeUtils
    {
        /// <summary>
        /// Time of the last saved order-log response, shared by all calls for the life of the
        /// process. It starts four hours back, so the first response of the process already passes
        /// the save check in VeerouteGetOrdersLogResponceReceived: 4.0 + 0.2 &gt; 4.
        /// </summary>
        private static DateTime LastLogResponseSaveDate = DateTime.Now.AddHours(-4);
        /// <summary>
        /// Time of the last previous-day reload in VeerouteGetAocsCallBackGetOrdersWithZone.
        /// Starting two hours back lets the first call before 13:00 reload yesterday at once: 2.0 +
        /// 0.1 &gt; 2.
        /// </summary>
        private static DateTime PreviousDayLoadTime = DateTime.Now.AddHours(-2);

        /// <summary>
        /// One row of the attachment table named by the order import: the owning document, the
        /// source URI and a date text used in the file description. FilePath stays null until
        /// DownloadAttachment finishes writing the file, and the caller registers only attachments
        /// that have a path.
        /// </summary>
        private class DocAttachment
        {
            public int DocId { get; set; }
            public string Uri { get; set; }
            public string Date { get; set; }
            public string FilePath { get; set; }
        }

        /// <summary>
        /// Connection data taken from the exchange schema: base host without a trailing slash,
        /// login of the form account.login, and the decrypted password.
        /// </summary>
        private struct VeerouteCredentials
        {
            public string Host;
            public string User;
            public string Password;
        }

        /// <summary>
        /// Length, in hours, of the order-log window requested by VeerouteImportDocumentStatuses.
        /// It is also the spacing that limits how often order-log responses are saved to disk.
        /// </summary>
        private const int DefaultOrderLogPeriodInHours = 4;
        /// <summary>
        /// Pause between queued per-area requests, in milliseconds. It is used as the queue's
        /// RequestPeriodMSec and as an explicit sleep before the orders-with-zone batch.
        /// </summary>
        private const int DefaultRequestPeriodMSec = 2200;

        /// <summary>
        /// Cached result of GetResponseSaveDirPath; it stays null until the first call.
        /// </summary>
        private static string _responseSaveDirPath = null;

        /// <summary>
        /// Win32 logon used by DownloadAttachment to obtain a token for impersonation. It returns
        /// false when the logon fails, and the error is kept for the last-Win32-error value.
        /// </summary>
        [DllImport("advapi32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern bool LogonUser(String lpszUsername, String lpszDomain, String lpszPassword,
            int dwLogonType, int dwLogonProvider, out IntPtr phToken);

        /// <summary>
        /// Builds credentials from the exchange schema, decrypting the stored password with
        /// CryptUtils.
        /// </summary>
        private static VeerouteCredentials GetCredentials(MarketExchangeSchema exchangeSchema)
        {
            // - host: 'https://drive.veeroute.ru' (without slash in the end) 
            // - user: '<client>.<login>' 
            // - password: '<password>'
            var credentials = new VeerouteCredentials
            {
                Host = exchangeSchema.WebServiceUrl,
                User = exchangeSchema.WebServiceLogin,
                Password = CryptUtils.DecryptString(exchangeSchema.WebServicePassword)
            };

            if (credentials.Host.EndsWith("/"))
            {
                credentials.Host = credentials.Host.Remove(credentials.Host.Length - 1);
            }

            return credentials;
        }

        private static Request VeerouteCreateSession(VeerouteCredentials credentials)
        {
            // Convenience overload that unpacks the credentials.
            return VeerouteCreateSession(credentials.Host, credentials.User, credentials.Password);
        }

        /// <summary>
        /// Returns a request that opens a session. It must come first in its queue, because the
        /// later requests read the sessionID variable that its callback stores.
        /// </summary>
        private static Request VeerouteCreateSession(string host, string user, string password)
        {
            // The account ID is the text before the first dot. A login with no dot (index -1) or
            // with a leading dot (index 0) is rejected. Example: "shop.ivan" gives account "shop",
            // while the full "shop.ivan" is still sent as the user.
            var dotIndex = user.IndexOf('.');
            if (dotIndex < 1)
            {
                throw new ArgumentException("Имя пользователя не соответствует шаблону <account>.<login>.");
            }
            var account = user.Substring(0, dotIndex);

            var request = new Request();

            // https://drive.veeroute.ru/rest/2/authentication/createSession?accountID={your.account.id}&user={your.user.login}&password={your.user.password}
            request.UriTemplate = new StringTemplate
            {
                Template = $"{host}/rest/2/authentication/createSession?accountID={account}&user={user}&password={password}"
            };

            // Parses the XML reply. If there is no sessionID element, the reply is turned into an
            // AuthenticationException that carries the code and message of the first API error.
            // When no error items can be read, the exception carries the whole reply text instead.
            request.Callback = (responseFromServer, variables) =>
            {
                var responseString = RequestUtils.ReadResponseAsString(responseFromServer);

                using (var reader = XmlReader.Create(new StringReader(responseString)))
                {
                    if (!reader.ReadToFollowing("sessionID"))
                    {
                        var apiErrors = VeerouteErrors.GetFromApiResponse(responseString);
                        if (apiErrors == null || apiErrors.Items == null || apiErrors.Items.Count == 0)
                        {
                            throw new AuthenticationException(
                                string.Format("Неизвестная ошибка аутентификации {0}", responseString));
                        }
                        else
                        {
                            throw new AuthenticationException(
                                string.Format("Ошибка аутентификации [{0}] {1}", apiErrors.Items[0].ErrorCode,
                                    apiErrors.Items[0].ErrorMessage));
                        }
                    }

                    // Reads the element text right after ReadToFollowing has positioned the reader
                    // on sessionID.
                    var sessionId = reader.ReadElementContentAsString();
                    // Stores the ID in the queue variables. Every later template that lists
                    // sessionID in VariableNames is filled from this entry.
                    variables["sessionID"] = sessionId;
                }
            };
            return request;
        }

        /// <summary>
        /// Writes a response into the response folder, overwriting any file with the same name.
        /// Errors are only logged, so a failed save never interrupts the import that called it.
        /// </summary>
        private static void SaveResponse(string response, string filename, DebugLog debugLog)
        {
            var filePath = Path.Combine(GetResponseSaveDirPath(), filename);
            try
            {
                using (var sw = new StreamWriter(filePath, false))
                {
                    sw.Write(response);
                }
            }
            catch (Exception exc)
            {
                debugLog.Print("Error saving the response: {0}", new object[]{exc});
            }
        }

        /// <summary>
        /// Returns the folder for saved responses under the system temp path, creating it on the
        /// first call and caching the path. Later calls return the cached path without checking
        /// that the folder still exists.
        /// </summary>
        public static string GetResponseSaveDirPath()
        {
            if (!string.IsNullOrEmpty(_responseSaveDirPath))
            {
                return _responseSaveDirPath;
            }

            // Fixed subfolder name under Path.GetTempPath.
            _responseSaveDirPath = Path.Combine(Path.GetTempPath(), "VeerouteResponse");
                
            if (!Directory.Exists(_responseSaveDirPath))
            {
                Directory.CreateDirectory(_responseSaveDirPath);
            }

            return _responseSaveDirPath;
        }
        #region Импорт статусов документов из Veroute

        /// <summary>
        /// Get order statuses
        /// https://rlo.veeroute.pro/doc/rest-api/typical-actions/#apipost2restdistribution-apiordersgetorderstatuses
        /// </summary>
        /// <param name="sqlCnn"></param>
        /// <param name="spid"></param>
        /// <param name="exchangeSchema"></param>
        /// <param name="importSchema"></param>
        /// <param name="debugLog"></param>
        public static void VeerouteImportDocumentStatuses(
            SqlConnection sqlCnn,
            int spid,
            MarketExchangeSchema exchangeSchema,
            MarketImportSchema importSchema,
            DebugLog debugLog)
        {
            // The window ends now and starts DefaultOrderLogPeriodInHours earlier: a call at 16:00
            // asks for 12:00 to 16:00.
            var credentials = GetCredentials(exchangeSchema);                                       
            var endDateTime = DateTime.Now;
            var beginDateTime = endDateTime.AddHours(-DefaultOrderLogPeriodInHours);

            VeerouteGetOrdersLog(sqlCnn, credentials, beginDateTime, endDateTime, debugLog);
        }

        /// <summary>
        /// Overload that takes only the end of the window and derives the start: an end of 16:00
        /// gives a window from 12:00 to 16:00.
        /// </summary>
        private static void VeerouteGetOrdersLog(
            SqlConnection sqlCnn,
            VeerouteCredentials credentials,
            DateTime endDateTime,
            DebugLog debugLog)
        {
            VeerouteGetOrdersLog(sqlCnn, credentials, endDateTime.AddHours(-DefaultOrderLogPeriodInHours), endDateTime, debugLog);
        }
        
        /// <summary>
        /// Opens a session and posts a getOrdersLog request for the given window. The reply is
        /// stored by VeerouteGetOrdersLogResponceReceived, which gets endDateTime as its date.
        /// </summary>
        private static void VeerouteGetOrdersLog( 
            SqlConnection sqlCnn,
            VeerouteCredentials credentials,
            DateTime beginDateTime,
            DateTime endDateTime,
            DebugLog debugLog)
        {
            // Logs the host, user and window before anything is sent, so the log shows the range
            // even when the request fails.
            debugLog.Print("VeerouteGetOrdersLog host:{0}; user:{1}; beginDate:{2}; endDate:{3}",
                new object[]{credentials.Host, credentials.User, beginDateTime, endDateTime});

            // XML body for getOrdersLog. Times are converted to UTC and written in sortable format
            // with ".00Z" appended, so a local 12:30:00 at UTC+3 becomes "...T09:30:00.00Z". The
            // {0} placeholder receives the session ID from the queue variables.
            var dataTemplate = new StringTemplate
            {
                Template = "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>" +
                           "<apiRequest>" +
                           "<sessionID>{0}</sessionID>" +
                           "<filter>" +
                           "<limit>20000</limit>" +
                           "<date>" +
                           "<begin>" + beginDateTime.ToUniversalTime().ToString("s")+".00Z" + "</begin>" +
                           "<end>" + endDateTime.ToUniversalTime().ToString("s")+".00Z" + "</end>" +
                           "</date>" +
                           "</filter>" +
                           "</apiRequest>",
                VariableNames = new[] { "sessionID" }
            };

            // The session request is queued first, so the sessionID variable exists when the
            // getOrdersLog body is filled.
            var queue = new WebRequestQueue(debugLog);
            queue.AddRequest(VeerouteCreateSession(credentials));
            queue.AddRequest(new Request
            {
                // https://rlo.veeroute.pro/doc/rest-api/typical-actions/#apipost2restdistribution-apiordersgetorderslog
                UriTemplate = new StringTemplate
                {
                    Template = $"{credentials.Host}/rest/2/distribution-api/orders/getOrdersLog",
                },
                DataTemplate = dataTemplate,
                ContentType = "application/xml",
                Callback = (response, vars) =>
                {
                    VeerouteGetOrdersLogResponceReceived(sqlCnn, response, debugLog, endDateTime);
                }
            });
            // Runs both requests; the import itself happens inside the second request's callback.
            queue.ExecuteQueue();
        }

        private static void VeerouteGetOrdersLogResponceReceived(
            SqlConnection sqlCnn,
            HttpWebResponse response,
            DebugLog debugLog,
            DateTime date
            )
        {
            // Reads the whole response as text before any database work.
            var responseString = RequestUtils.ReadResponseAsString(response);
            debugLog.Print("VeerouteGetOrdersLogResponceReceived Импорт_XML_Статусы_документов_TMS");

            // Saves only when more than 3.8 hours have passed since the last save. With the last
            // save at 08:00, a date of 11:50 gives 3.83 + 0.2 > 4 and saves, while 11:40 gives
            // 3.67 + 0.2 and does not. The file name holds only the day, so a later save on the
            // same day overwrites it.
            if ((date - LastLogResponseSaveDate).TotalHours + 0.2 > DefaultOrderLogPeriodInHours)
            {
                SaveResponse(responseString, $"GetOrdersLogResponce_{date.ToString("yyyyMMdd")}.xml", debugLog);
                LastLogResponseSaveDate = date;
            }

            // The connection may have been closed by an earlier callback, so it is reopened when
            // needed. It is closed again only after a successful import.
            if (sqlCnn.State != ConnectionState.Open)
            {
                sqlCnn.Open();
            }

            using (var sqlCmd = sqlCnn.CreateCommand())
            {
                try
                {
                    sqlCmd.CommandType = CommandType.StoredProcedure;
                    sqlCmd.CommandTimeout = 3600;
                    sqlCmd.CommandText = @"[Импорт_XML_Статусы_документов_TMS]";
                    // The whole response text, declaration included, is passed as @xml. The
                    // procedure reports its result in @Сообщение, which is logged.
                    sqlCmd.Parameters.Add(new SqlParameter("@xml", responseString));
                    var outParam = DbUtils.NewOutputStringSqlParameter(300, "@Сообщение");
                    sqlCmd.Parameters.Add(outParam);
                    sqlCmd.ExecuteNonQuery();
                    debugLog.Print("Импорт завершен {0}", new object[]{outParam.Value});
                    sqlCnn.Close();
                }
                catch (Exception e)
                {
                    // Failures are logged together with the full response text and are not
                    // rethrown, so the queue's caller sees no error.
                    debugLog.Print("Ошибка записи статусов документов из Veroute : {0}", new object[] { e });
                    debugLog.Print("VeerouteGetOrdersLog response:{0}", new object[] { responseString });
                }
            }
        }

        #endregion

        #region Импорт данных Документов и Территорий
        /// <summary>
        /// Импорт ным данных Документов и Территорий по профилю
        /// </summary>
        /// <param name="sqlCnn"></param>
        /// <param name="spid"></param>
        /// <param name="exchangeSchema"></param>
        /// <param name="importSchema"></param>
        /// <param name="debugLog"></param>
        public static void VeerouteImportOrderParametersByAOC(
            SqlConnection sqlCnn,
            int spid,
            MarketExchangeSchema exchangeSchema,
            MarketImportSchema importSchema,
            DebugLog debugLog,
            DateTime date)
        {
            //https://rlo.veeroute.pro/doc/rest-api/typical-actions/#apipost2restdistribution-apiordersgetorderswithzone
            var credentials = GetCredentials(exchangeSchema);

            // Fetches the areas of control first. The callback then requests orders with zones for
            // each area on date, and before 13:00 may also request the previous day.
            debugLog.Print("VeerouteImportOrderParametersByAOC host:{0}; user:{1}; date:{2}", new object[]{credentials.Host, credentials.User, date});
            // The handler is passed as a delegate, so the same area-fetching code serves both this
            // import and the scheduling-zone import.
            VeerouteGetAreaOfControls(sqlCnn, credentials, new AOCsListReceivedCallback(VeerouteGetAocsCallBackGetOrdersWithZone), debugLog, exchangeSchema, date);            
        }

        /// <summary>
        /// Signature of the handler that receives the areas-of-control reply. It also gets the
        /// queue variables (host and sessionID), so it can build follow-up requests without opening
        /// a new session.
        /// </summary>
        private delegate void AOCsListReceivedCallback(SqlConnection sqlCnn, HttpWebResponse responseFromServer, Dictionary<string, object> variables, DebugLog debugLog, MarketExchangeSchema exchangeSchema, DateTime date);
        
        /// <summary>
        /// Opens a session, requests the list of areas of control, then hands the reply and the
        /// queue variables to callback.
        /// </summary>
        private static void VeerouteGetAreaOfControls(
            SqlConnection sqlCnn,
            VeerouteCredentials credentials,
            AOCsListReceivedCallback callback,
            DebugLog debugLog,
            MarketExchangeSchema exchangeSchema,
            DateTime date)
        {
            debugLog.Print("VeerouteGetAreaOfControls host:{0}; user:{1};", new object[]{credentials.Host, credentials.User});

            var queue = new WebRequestQueue(debugLog);
            // host is put into the shared variables because the follow-up queues read it from
            // there, not from the credentials.
            queue.Variables.Add("host", credentials.Host);
            queue.AddRequest(VeerouteCreateSession(credentials));
            // Inside the interpolated string, {"{0}"} inserts a literal {0}, which the queue later
            // fills with sessionID.
            queue.AddRequest(new Request
            {
                UriTemplate = new StringTemplate
                {
                    Template = $"{credentials.Host}/rest/2/distribution-api/objects/getAreaOfControls?sessionID={"{0}"}",
                    VariableNames = new[] { "sessionID" }
                },

                Callback = (response, vars) =>
                {
                    // The callback runs inside this queue, so the follow-up queue it builds starts
                    // while this one is still executing.
                    callback(sqlCnn, response, vars, debugLog, exchangeSchema, date);
                }
            });

            queue.ExecuteQueue();
        }

        private static void VeerouteGetAocsCallBackGetOrdersWithZone(
            SqlConnection sqlCnn,
            HttpWebResponse responsefromserver,
            Dictionary<string, object> variables,
            DebugLog debugLog,
            MarketExchangeSchema exchangeSchema,
            DateTime date)
        {
            // Parses the list of areas; a null result means nothing to request.
            var aocs = Aocs.GetFromServerResponse(responsefromserver);
            if (aocs == null)
            {
                return;
            }

            // Waits one request period after the area request before the per-area batch starts.
            Thread.Sleep(DefaultRequestPeriodMSec);
            VeerouteGetOrdersWithZoneByAocs(sqlCnn, variables, aocs, date, debugLog, exchangeSchema);
            
            // До 13 часов дополнительно загружаем данные за предыдущий день
            if (date.Hour < 13)
            {
                // Before 13:00, yesterday is reloaded at most about every two hours. A date of
                // 09:00 after a reload at 07:00 gives 2.0 + 0.1 > 2 and reloads, while 08:30 gives
                // 1.5 + 0.1 and skips. The timestamp is updated only after the reload call
                // returns.
                if ((date - PreviousDayLoadTime).TotalHours + 0.1 > 2)
                {
                    VeerouteGetOrdersWithZoneByAocs(sqlCnn, variables, aocs, date.AddDays(-1), debugLog, exchangeSchema);
                    PreviousDayLoadTime = date;
                }                
            }
            
        }

        /// <summary>
        /// Queues one getOrdersWithZone request per area for date. It reuses the variables of the
        /// area request, so the same sessionID and host apply, and spaces the requests by
        /// DefaultRequestPeriodMSec.
        /// </summary>
        private static void VeerouteGetOrdersWithZoneByAocs(SqlConnection sqlCnn, Dictionary<string, object> variables,
            Aocs aocs, DateTime date, DebugLog debugLog, MarketExchangeSchema exchangeSchema)
        {
            debugLog.Print("VeerouteGetOrdersWithZoneByAocs date:{0}", new object[]{ date});

            // host must have been stored by VeerouteGetAreaOfControls; without it this lookup
            // throws KeyNotFoundException.
            string host = variables["host"].ToString();
            var queue = new WebRequestQueue(debugLog) { Variables = variables, RequestPeriodMSec = DefaultRequestPeriodMSec };
            foreach (Aoc aoc in aocs.Items)
            {
                // Local copy captured by the callback, so each callback logs and saves under its
                // own area.
                var aoc1 = aoc;
                // The date is sent as dd.MM.yyyy: the 5th of March is written as 05.03 followed by
                // the year.
                queue.AddRequest(new Request
                {
                    // https://rlo.veeroute.pro/doc/rest-api/typical-actions/#apipost2restdistribution-apiordersgetorderswithzone
                    UriTemplate = new StringTemplate
                    {
                        Template = $"{host}/rest/2/distribution-api/orders/getOrdersWithZone?sessionID={"{0}"}&date={date.ToString("dd.MM.yyyy")}&aocID={aoc1.ID}",
                        VariableNames = new[] { "sessionID" }
                    },
                    Callback = (response, vars) =>
                    {
                        VeerouteGetOrdersWithZoneResponceReceived(sqlCnn, response, debugLog, aoc1, exchangeSchema, date);
                    }
                });
            }

            queue.ExecuteQueue();
        }

        /// <summary>
        /// Stores one area's orders. It saves the raw reply and runs the status import procedure.
        /// When that procedure names an attachment table, it downloads each file and links it to
        /// its document.
        /// </summary>
        private static void VeerouteGetOrdersWithZoneResponceReceived(
            SqlConnection sqlCnn,
            HttpWebResponse responseFromServer,
            DebugLog debugLog,
            Aoc aoc,
            MarketExchangeSchema exchangeSchema,
            DateTime date
            )
        {
            var responseString = RequestUtils.ReadResponseAsString(responseFromServer);

            // Saved on every reply as one file per area and day; a repeated run for the same area
            // and day overwrites it.
            SaveResponse(responseString, $"OrdersWithZoneResponce_{aoc.ID}_{date.ToString("yyyyMMdd")}.xml", debugLog);
            List<DocAttachment> attachments = null;
            var photoDirPath = string.Empty;
            var userName = "";
            var userPassword = "";

            // Everything up to and including the declaration's "?>" is cut off before the text
            // goes to SQL Server, as in the export handlers.
            responseString = responseString.Substring(responseString.IndexOf("?>", StringComparison.Ordinal) + 2);

            if (sqlCnn.State != ConnectionState.Open)
            {
                sqlCnn.Open();
            }

            using (var sqlCmd = sqlCnn.CreateCommand())
            {
                try
                {
                    sqlCmd.CommandType = CommandType.StoredProcedure;
                    sqlCmd.CommandTimeout = 3600;
                    sqlCmd.CommandText = @"[Импорт_XML_Статусы_документов_TMS]";
                    sqlCmd.Parameters.Add(new SqlParameter("@xml", responseString));
                    var sqlParam = DbUtils.NewOutputStringSqlParameter(300, "@Сообщение");
                    sqlCmd.Parameters.Add(sqlParam);
                    // @Таблица_файлы returns the name of a table that lists attachments; an empty
                    // value means there is nothing to download.
                    var sqlParam2 = DbUtils.NewOutputStringSqlParameter(100, "@Таблица_файлы");
                    sqlCmd.Parameters.Add(sqlParam2);
                    sqlCmd.ExecuteNonQuery();
                    debugLog.Print("AOC {0}={1}. Импорт завершен.", new object[]{aoc.ID, aoc.Name});

                    // DBNull gives an empty string here, so a missing value is handled the same
                    // way as an empty one.
                    var fileTable = sqlParam2.Value.ToString();
                    if (!string.IsNullOrEmpty(fileTable))
                    {
                        debugLog.Print("AOC {1}={2}. Чтение файлов из таблицы {0}", new object[] { fileTable, aoc.ID, aoc.Name });
                        attachments = new List<DocAttachment>();
                        // The table name is bracket-quoted with every ] doubled, so "a]b" is
                        // queried as [a]]b]. Each row needs an int docId plus Attachment and date
                        // columns.
                        using (var reader = sqlCnn.ExecuteReader($"select * from [{fileTable.Replace("]", "]]")}]"))
                        {
                            while (reader.Read())
                            {
                                attachments.Add(new DocAttachment()
                                {
                                    DocId = (int)reader["docId"],
                                    Uri = reader["Attachment"].ToString(),
                                    Date = reader["date"].ToString()
                                });
                            }
                        }

                        // The target folder for downloaded photos comes from a settings function;
                        // the code reads its first row as the path.
                        using (var sqlReader = sqlCnn.ExecuteReader(
                            "SELECT dbo.Чтение_текста_из_Настроек ('Путь к файлам фотоотчетов')"))
                        {
                            sqlReader.Read();
                            photoDirPath = sqlReader[0].ToString();
                            debugLog.Print("Путь к файлам фотоотчетов. {0}", new object[]{photoDirPath});
                        }
                        
                        // The marketplace user's name and decrypted password are kept for the
                        // impersonated download in DownloadAttachment.
                        userName = MarketDbUtils.GetUserNameById(sqlCnn, exchangeSchema.MarketUserId);
                        userPassword = CryptUtils.DecryptString(exchangeSchema.MarketUserPassword);
                    }
                }
                catch (Exception e)
                {
                    debugLog.Print("AOC {1}-{2}. Ошибка записи доп. полей документов и Территорий из Veroute: {0}", new object[] { e, aoc.ID, aoc.Name });
                    debugLog.Print("VeerouteGetOrdersWithZoneResponceReceived response:{0}", new object[] { responseString });
                }
                finally
                {
                    // Closes the connection whether or not the import succeeded; each attachment
                    // below reopens it for its own registration.
                    sqlCnn.Close();
                }
            }
            
            // Загрузка вложений
            if (attachments == null)
            {
                // No attachment table was returned, so the work ends after the import.
                return;
            }
            
            debugLog.Print("AOC {1}-{2}. Загружаем прикрепленные файлы ({0})", new object[] { attachments.Count, aoc.ID, aoc.Name });
            
            // Attachments are handled one at a time. A failed download leaves FilePath empty and
            // the file is skipped. A failed registration is logged and does not stop the loop.
            foreach (var attachment in attachments)
            {
                debugLog.Print("Загрузка файла {0}", new object[] { attachment.Uri });
                // The file name is the last segment of the URI, so ".../img/1234.jpg" gives
                // "1234.jpg". DocId + ".jpg" is used only if GetFileName yields null.
                var fileName = Path.GetFileName(attachment.Uri) ?? $"{attachment.DocId}.jpg";
                DownloadAttachment(attachment, photoDirPath, debugLog, userName, userPassword, fileName);
                if (!string.IsNullOrEmpty(attachment.FilePath))
                {
                    try
                    {
                        // The connection was closed by the finally block above, so it is opened
                        // for each registration and closed again in finally.
                        sqlCnn.Open();
                        // Links the saved file to the document. @Код_фотоотчета is passed with
                        // only its type set, and the description is "Фото от " followed by the
                        // date text from the attachment row.
                        sqlCnn.ExecuteNonQuerySp(
                            "Фотоотчеты_Добавление_файла_к_документу",
                            new SqlParameter("@Код_документа", attachment.DocId),
                            new SqlParameter("@Код_фотоотчета", SqlDbType.BigInt),
                            new SqlParameter("@Путь_к_файлу", attachment.FilePath),
                            DbUtils.NewOutputStringSqlParameter(300, "@Сообщение"),
                            new SqlParameter("@Название_файла", fileName),
                            new SqlParameter("@Описание_файла", "Фото от " + attachment.Date)
                        );
                    }
                    catch (Exception e)
                    {
                        debugLog.Print("Ошибка при добавлении файла к документу docId={0}, file={1}: {2}",
                            new object[] { attachment.DocId, attachment.FilePath, e });
                    }
                    finally
                    {
                        sqlCnn.Close();
                    }                    
                }
            }
            // Logged after every attachment has been tried, whatever their results.
            debugLog.Print("Загрузка файлов завершена");
        }

        /// <summary>
        /// Downloads one attachment into dir while impersonating the marketplace user in the
        /// process's domain, then records the saved path in attachment.FilePath. A failed logon
        /// returns quietly, and any exception is logged. In both cases FilePath stays unset.
        /// </summary>
        private static void DownloadAttachment(DocAttachment attachment, string dir, DebugLog debugLog, string userName,
                                    string userPsw, string fileName = "")
        {            
            // An empty fileName falls back to the URI's last segment, and then to DocId + ".jpg".
            if (string.IsNullOrEmpty(fileName))
            {
                fileName = Path.GetFileName(attachment.Uri) ?? $"{attachment.DocId}.jpg";
            }

            // The logon uses the domain of the account that runs this process.
            var domainName = Environment.UserDomainName;

            debugLog.Print("Загружаем вложение от имени {0}@{1}", new object[]{userName, domainName});

            try
            {
                // Get the user token for the specified user, domain, and password using the  
                // unmanaged LogonUser method.  
                // The local machine name can be used for the domain name to impersonate a user on this machine. 
                var returnValue = LogonUser(userName, domainName, userPsw, 2, 0, out IntPtr token);

                // Logon failure ends the download without a log entry beyond the line above.
                if (!returnValue)
                {
                    return;
                }

                // Inside this using block, the file access and the HTTP GET run under the
                // logged-on account. Disposing the context returns to the process identity.
                var windowsIdentity = new WindowsIdentity(token);
                using (windowsIdentity.Impersonate())
                {
                    // The destination path comes from FileOperations.GetUnusedFileName for
                    // fileName in dir and is chosen before the download starts.
                    var destinationPath = FileOperations.GetUnusedFileName(fileName, dir);

                    // Plain HTTP GET of the attachment URI. An error status makes GetResponse
                    // throw WebException, which the catch below logs.
                    var req = (HttpWebRequest) WebRequest.Create(new Uri(attachment.Uri));
                    req.Method = "GET";

                    using (var objStream = req.GetResponse().GetResponseStream())
                    {
                        if (objStream != null)
                        {
                            using (var fileStream = new FileStream(destinationPath, FileMode.Create, FileAccess.Write,
                                FileShare.None))
                            {
                                // Copies the body in 4096-byte chunks until Read returns 0.
                                const int bufferLength = 4096;
                                var buffer = new byte[bufferLength];
                                int count;
                                while ((count = objStream.Read(buffer, 0, bufferLength)) > 0)
                                {
                                    fileStream.Write(buffer, 0, count);
                                }
                            }
                        }
                    }

                    // Set at the end of the try block, so an exception during the download leaves
                    // it unset and the caller skips registration.
                    attachment.FilePath = destinationPath;
                }
            }
            catch (Exception e)
            {
                debugLog.Print("Ошибка при загрузке файла {0}: {1}", new object[]{attachment.Uri, e.ToString()});
            }
        }

        #endregion




        #region Импорт данных Территорий

        /// <summary>
        /// Импорт ным данных  Территорий по профилю
        /// </summary>
        /// <param name="sqlCnn"></param>
        /// <param name="spid"></param>
        /// <param name="exchangeSchema"></param>
        /// <param name="importSchema"></param>
        /// <param name="debugLog"></param>
        public static void VeerouteImportSchedulingZonesByAOC(
            SqlConnection sqlCnn,
            int spid,
            MarketExchangeSchema exchangeSchema,
            MarketImportSchema importSchema,
            DebugLog debugLog)
        {
            // Reads the same credentials as the other imports; the session is opened by
            // VeerouteGetAreaOfControls.
            var credentials = GetCredentials(exchangeSchema);

            // No exchange schema is passed, and the date is just the current time, because the
            // zone handler uses only the connection, the variables and the log.
            VeerouteGetAreaOfControls(sqlCnn, credentials, new AOCsListReceivedCallback(VeerouteGetAocsCallBackGetZones), debugLog, null, DateTime.Now);
        }

        private static void VeerouteGetAocsCallBackGetZones(
            SqlConnection sqlCnn,
            HttpWebResponse responsefromserver,
            Dictionary<string, object> variables,
            DebugLog debugLog,
            MarketExchangeSchema exchangeSchema,
            DateTime date)
        {
            // Parses the area list; null ends the import without further requests.
            var aocs = Aocs.GetFromServerResponse(responsefromserver);
            if (aocs == null)
            {
                return;
            }

            // Unlike the order handler, no pause comes before this batch; the spacing comes only
            // from the queue's RequestPeriodMSec.
            VeerouteGetSchedulingZonesByAocs(sqlCnn, variables, aocs, debugLog);
        }

        /// <summary>
        /// Queues one getSchedulingZones request per area, spaced by DefaultRequestPeriodMSec. It
        /// reuses the sessionID and host from the area request.
        /// </summary>
        private static void VeerouteGetSchedulingZonesByAocs(
            SqlConnection sqlCnn,
            Dictionary<string, object> variables,
            Aocs aocs,
            DebugLog debugLog)
        {
            string host = variables["host"].ToString();
            var queue = new WebRequestQueue(debugLog) { Variables = variables, RequestPeriodMSec = DefaultRequestPeriodMSec };
            foreach (Aoc aoc in aocs.Items)
            {
                // Local copy captured by the callback, so each reply is logged under its own area
                // ID.
                var aoc1 = aoc;
                queue.AddRequest(new Request
                {
                    UriTemplate = new StringTemplate
                    {
                        Template = $"{host}/rest/2/distribution-api/objects/getSchedulingZones?sessionID={"{0}"}&aocID={aoc1.ID}",
                        VariableNames = new[] { "sessionID" }
                    },
                    Callback = (response, vars) =>
                    {
                        VeerouteGetSchedulingZonesResponseReceived(sqlCnn, response, debugLog, aoc1.ID);
                    }
                });
            }

            queue.ExecuteQueue();
        }

        /// <summary>
        /// Imports one area's zones through the territory procedure; aocId is used only in log
        /// messages.
        /// </summary>
        private static void VeerouteGetSchedulingZonesResponseReceived(SqlConnection sqlCnn, HttpWebResponse response, DebugLog debugLog, int aocId = 0)
        {
            // The response is read before the connection is touched, so the text can still be
            // logged if the import fails.
            var responseString = RequestUtils.ReadResponseAsString(response);
            using (var cmd = sqlCnn.CreateCommand())
            {
                if (sqlCnn.State != ConnectionState.Open)
                {
                    sqlCnn.Open();
                }

                try
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.CommandTimeout = 3600;
                    cmd.CommandText =
                        $"[Импорт_XML_Территории_TMS]";
                    // The procedure's return value is read after the call and logged as the number
                    // of added or updated records.
                    var returnParam = new SqlParameter { Direction = ParameterDirection.ReturnValue };
                    cmd.Parameters.Add(returnParam);
                    cmd.Parameters.Add(new SqlParameter("@xml", responseString));
                    var messageParam = DbUtils.NewOutputStringSqlParameter(300, "@Сообщение");
                    cmd.Parameters.Add(messageParam);
                    cmd.ExecuteNonQuery();
                    // An unset output message comes back as DBNull, whose ToString is empty, so
                    // only real messages are logged.
                    if (!string.IsNullOrEmpty(messageParam.Value.ToString()))
                    {
                        debugLog.Print("Импорт территорий aocId={0}:{1}", new object[]{aocId, messageParam.Value});
                    }

                    debugLog.Print(
                        "Импорт территорий завершен. aocId={0}. Добавлено/Обновлено записей : {1}",
                        new object[]{aocId, returnParam.Value}
                    );
                    sqlCnn.Close();
                }
                catch (Exception e)
                {
                    // Errors are logged with the area ID and full response, and the loop of queued
                    // requests continues.
                    debugLog.Print("Ошибка записи Территорий из Veroute {1}: {0}", new object[] { e, aocId });
                    debugLog.Print("VeerouteGetSchedulingZonesResponseReceived response:{0}", new object[] { responseString });
                }
            }
        }

        /// <summary>
        /// Получение расписаний
        /// </summary>
        /// <param name="sqlCnn"></param>
        /// <param name="variables"></param>
        /// <param name="aocs"></param>
        /// <param name="date"></param>
        /// <param name="debugLog"></param>
        private static void VeerouteGetSchedulesByAOCsOnDate(
            SqlConnection sqlCnn,
            Dictionary<string, object> variables,
            Aocs aocs, //Получен из Veroute
            DateTime date,
            DebugLog debugLog)
        {

            // Queues one schedule request per area for date, reusing the session and host
            // variables. No RequestPeriodMSec is set, and the replies go to
            // VeerouteGetScheduleByAOCResponceReceived without the area.
            string host = variables["host"].ToString();
            var queue = new WebRequestQueue(debugLog) { Variables = variables };
            foreach (Aoc aoc in aocs.Items)
            {
                queue.AddRequest(
                    new Request
                    {
                        //https://rlo.veeroute.pro/doc/rest-api/typical-actions/#getting-schedule
                        UriTemplate = new StringTemplate
                        {
                            Template =
                                $"{host}/rest/2/distribution-api/schedules/getScheduleByAOCOnDate?sessionID={"{0}"}&date={date.ToString("dd.MM.yyyy")}&aocID={aoc.ID}",
                            VariableNames = new[] { "sessionID" }
                        },
                        Callback = (response, vars) =>
                        {
                            VeerouteGetScheduleByAOCResponceReceived(sqlCnn, response, debugLog);
                        }
                    });
            }

            queue.ExecuteQueue();
        }

        private static void VeerouteGetScheduleByAOCResponceReceived(
            SqlConnection sqlCnn,
            HttpWebResponse response,
            DebugLog debugLog
            )
        {
            // Schedule replies go unchanged to the same status import procedure used for order
            // logs; on success only this line is logged.
            debugLog.Print("VeerouteGetScheduleByAOCResponceReceived Импорт_XML_Статусы_документов_TMS");

            var responseString = RequestUtils.ReadResponseAsString(response);

            // Reopens the connection if an earlier callback closed it; it is closed again only
            // after a successful import.
            if (sqlCnn.State != ConnectionState.Open)
            {
                sqlCnn.Open();
            }

            using (var cmd = sqlCnn.CreateCommand())
            {
                try
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.CommandTimeout = 3600;
                    cmd.CommandText = @"[Импорт_XML_Статусы_документов_TMS]";
                    cmd.Parameters.Add(new SqlParameter("@xml", responseString));
                    var outParam = DbUtils.NewOutputStringSqlParameter(300, "@Сообщение");
                    cmd.Parameters.Add(outParam);
                    cmd.ExecuteNonQuery();
                    sqlCnn.Close();
                }
                catch (Exception e)
                {
                    debugLog.Print("Ошибка записи доп. полей документов из Veroute : {0}", new object[] { e });
                    debugLog.Print("VeerouteGetScheduleByAOC response:{0}", new object[] { responseString });
                }
            }
        }
        #endregion

        #region Тестовая Выгрузка из Market в Veeroute -- Get Order Statuses
        /// <summary>
        /// Getting Order Statuses
        /// https://rlo.veeroute.pro/doc/rest-api/typical-actions/
        /// </summary>
        /// https://rlo.veeroute.pro/doc/rest-api/typical-actions/#getting-order-statuses
        /// <param name="host"></param>
        /// <param name="user"></param>
        /// <param name="password"></param>
        /// <param name="orderNumbers"></param>        
        public static void VeerouteGetOrderStatuses(string host, string user, string password, string[] orderNumbers)
        {
            // Queue without a debug log. Order numbers are joined with "*", so {"A1","B2"} becomes
            // "A1*B2" and is sent in the body as orders=A1*B2 next to the session ID.
            var queue = new WebRequestQueue(null);
            queue.Variables["orderNumbers"] = string.Join("*", orderNumbers);
            queue.AddRequest(VeerouteCreateSession(host, user, password));
            // No ContentType is set here, unlike the XML posts; the reply goes to
            // VeerouteGetOrderStatusesResponceReceived.
            queue.AddRequest(new Request
            {
                UriTemplate = new StringTemplate()
                {
                    Template = $"{host}/rest/2/distribution-api/orders/getOrderStatuses"
                },
                DataTemplate = new StringTemplate
                {
                    Template = "sessionID={0}&orders={1}",
                    VariableNames = new[] { "sessionID", "orderNumbers" }
                },
                Callback = VeerouteGetOrderStatusesResponceReceived
            });

            queue.ExecuteQueue();
        }
        #endregion

        #region Veroute Экспорт документов
        /// <summary>
        /// Create request - Marshrut files
        /// </summary>
        /// <param name="sqlCnn"></param>
        /// <param name="exchangeSchema"></param>
        /// <param name="exportSchema"></param>
        /// <param name="filePath"></param>
        /// <param name="tempTable"></param>
        /// <param name="parameters"></param>
        /// <param name="debugLog"></param>
        public static void VeerouteExportDocuments(SqlConnection sqlCnn, MarketExchangeSchema exchangeSchema,
                                                    MarketExportSchema exportSchema, string filePath, string tempTable,
                                                    List<MarketXmlParameter> parameters, DebugLog debugLog)
        {
            // Generates the export XML from tempTable with XmlGenerator, then posts it as an
            // orders/save request. Any exception, including an unknown encoding name, is logged
            // and not thrown.
            var encoding = exportSchema.Encoding;
            try
            {
                // Кодировка из профиля экспорта
                Encoding enc = Encoding.GetEncoding(encoding);

                var queryParam = new MarketXmlParameter("Query", String.Empty);

                // Both parameters are appended to the caller's list, so that list grows on each
                // call.
                parameters.Add(new MarketXmlParameter("СхемаЭкспорта", exportSchema.Id));
                parameters.Add(queryParam); // Параметр Query — строка запроса, будет определена позже

                // The extension is replaced by a timestamp: "docs.xml" exported at 14:05:09
                // becomes "docs_<yyyyMMdd>_140509.xml". A path without a dot makes Remove throw,
                // and the catch logs it.
                string modifiedFileName = filePath.Remove(filePath.LastIndexOf("."));
                var exFilePath =
                    $"{modifiedFileName}_{DateTime.Now.ToString("yyyyMMdd_HHmmss")}.xml";
                // The temp table name is bracket-quoted with every ] doubled before it goes into
                // the query text.
                queryParam.Value = $"SELECT * FROM [{tempTable?.Replace("]", "]]")}]";

                // When GenerateXml reports failure, nothing is sent.
                var xmlGenerator = new XmlGenerator(parameters, enc, debugLog, exportSchema.DecimalSeparator);
                
                // 1 - Генерация xml
                if (!xmlGenerator.GenerateXml(sqlCnn, exportSchema.StructureId, exFilePath))
                    return;

                // 2 - Создание запросов на вставку
                VeerouteExportDocuments_CreateRequests(sqlCnn, exchangeSchema, exportSchema, tempTable, exFilePath, debugLog);
            }
            catch (Exception exc)
            {
                debugLog.Print(
                    "Execute, Veeroute Export - Exception: ОШИБКА выгрузки в Veeroute '{0}'",
                    new object[]{exc});
            }
        }

        /// <summary>
        /// Reads the generated file into a body template and queues a new session followed by an
        /// orders/save post. The reply handler gets the documents table for finalization.
        /// </summary>
        private static void VeerouteExportDocuments_CreateRequests(
            SqlConnection sqlCnn,
            MarketExchangeSchema exchangeSchema,
            MarketExportSchema exportSchema,
            string docsTable,
            string filePath,
            DebugLog debugLog)
        {
            var credentials = GetCredentials(exchangeSchema);

            var dataTemplate = new StringTemplate();

            // Braces are doubled, so any literal { or } in the file survives the placeholder
            // substitution unchanged. The empty <sessionID /> element then becomes the {0} slot
            // for the session ID. It must appear exactly in that form, or the session ID is never
            // inserted.
            using (var streamReader = new StreamReader(filePath))
            {
                // Updating session id in the request
                dataTemplate.Template = streamReader.ReadToEnd().Replace("{", "{{").Replace("}", "}}")
                    .Replace("<sessionID />", "<sessionID>{0}</sessionID>");
                dataTemplate.VariableNames = new[] { "sessionID" };
            }
            
            var queue = new WebRequestQueue(debugLog);
            queue.AddRequest(VeerouteCreateSession(credentials));
            queue.AddRequest(new Request
            {
                UriTemplate = new StringTemplate
                {
                    Template = $"{credentials.Host}/rest/2/distribution-api/orders/save",
                    VariableNames = new[] { "sessionID" }
                },
                DataTemplate = dataTemplate,
                ContentType = "application/xml",
                Callback = (response, vars) =>
                {
                    VeerouteExportDocuments_ResponseRecieved(
                        sqlCnn,
                        exportSchema, 
                        response, 
                        docsTable,
                        debugLog);
                }
            });
            // The response is handled inside the callback, so the document table is finalized
            // during ExecuteQueue.
            queue.ExecuteQueue();
        }

        /// <summary>
        /// Finalizes the export by passing the service reply to Экспорт_документов_в_XML_Завершение
        /// with kind "TMS". A null reply ends the work with no finalization.
        /// </summary>
        private static void VeerouteExportDocuments_ResponseRecieved(
            SqlConnection sqlCnn,
            MarketExportSchema exportSchema, 
            HttpWebResponse response,
            string docsTable,
            DebugLog debugLog)
        {
            // Ответ сервера
            var xmlFromResponse = RequestUtils.ReadResponseAsString(response);

            if (xmlFromResponse == null)
            {
                return;
            }

            debugLog.Print("Экспорт документов Завершение");

            // Наборы данных (Таблица/Представление для выборки, невыгруженные документы) 
            try
            {
                // Удаляем указание на кодировку потому что connection работает с utf8 а oru-8 нет
                if (xmlFromResponse.Contains("<?xml "))
                {
                    xmlFromResponse = xmlFromResponse.Substring(xmlFromResponse.IndexOf("?>") + 2);
                }

                // The procedure reports in @Сообщение, which is always logged. A negative count
                // from ExecuteNonQuerySp is also logged as a failure.
                var resultMsg = DbUtils.NewOutputStringSqlParameter(300, "@Сообщение");
                int cnt = sqlCnn.ExecuteNonQuerySp(
                    "Экспорт_документов_в_XML_Завершение",
                    new SqlParameter("@Схема_экспорта", exportSchema.Id),
                    new SqlParameter("@Документы", docsTable),
                    new SqlParameter("@Вид_экспорта", "TMS"),
                    new SqlParameter("@Ответ", xmlFromResponse),
                    resultMsg
                );
                // Closed after the call, so the next user of this connection must open it again.
                sqlCnn.Close();

                if (cnt < 0)
                {
                    debugLog.Print("Неудача. Ответ сервера:", new object[]{xmlFromResponse});
                }
                debugLog.Print(resultMsg.Value);
            }
            catch (Exception e)
            {
                debugLog.Print("Ошибка завершения экспорта документов : {0}\n Ответ от сервера {1}",
                    new object[]{e, xmlFromResponse});
            }
        }
        #endregion

        #region Удаление документов из Veroute

        /// <summary>
        /// Удаление документов в Veaoute
        /// </summary>
        /// <param name="sqlCnn">SqlConnection</param>
        /// <param name="exchangeSchema">Схема обмена</param>
        /// <param name="exportSchema">Профиль экспорта</param>
        /// <param name="filePath">фаил для выгрузки</param>
        /// <param name="tempTable">временная таблица data</param>
        /// <param name="debugLog">Debug log</param>
        public static void VeerouteRemoveDeletedDocuments(SqlConnection sqlCnn, MarketExchangeSchema exchangeSchema,
                                                    MarketExportSchema exportSchema, string filePath, string tempTable,
                                                    DebugLog debugLog)
        {
            // state names the current step and is written into the log if anything fails.
            string state = "01 - Получаем данные из параметров";
            try
            {
                #region 01. Получение необходимых параметров

                // Подключаемся к базе данных

                state = "00 - Подключение";
                // The connection is opened here and closed in finally, so it must be closed on
                // entry. Open on an already open SqlConnection throws, and that ends in the catch
                // below.
                sqlCnn.Open();

                // 01. Получаем spid и реквизиты пользователя
                state = "01 Получение spid и реквизитов";
                // spid and the marketplace user name are passed to the export procedure so it can
                // build the data table for this session and user.
                int spid = MarketDbUtils.GetSpid(sqlCnn);
                string user = MarketDbUtils.GetUserNameById(sqlCnn, exchangeSchema.MarketUserId);

                debugLog.Print("Execute, RemoveDeletedDocument - Удаление документов от имени : '{0}'", new object[]{user});

                state = "02 - Запрос на получение данных";

                #endregion

                #region Выполнение запроса CMD
                string tempDataTable;

                using (var comm = sqlCnn.CreateCommand())
                {
                    try
                    {
                        comm.CommandType = CommandType.StoredProcedure;
                        comm.CommandTimeout = 3600;
                        // The export procedure, with @Удаленные = true, fills a temporary table
                        // with the documents to delete and returns its name in @Таблица (up to 50
                        // characters).
                        comm.CommandText = "RS_Экспорт_документов_в_XML_по_схеме";
                        comm.Parameters.Add(new SqlParameter("@spid", spid));
                        comm.Parameters.Add(new SqlParameter("@Схема_экспорта", exportSchema.Id));
                        comm.Parameters.Add(new SqlParameter("@Пользователь", user));
                        SqlParameter sqlParam = new SqlParameter
                        {
                            ParameterName = "@Таблица",
                            SqlDbType = SqlDbType.VarChar,
                            Size = 50,
                            Direction = ParameterDirection.Output
                        };
                        comm.Parameters.Add(sqlParam);
                        comm.Parameters.Add(new SqlParameter("@Удаленные", true));

                        comm.ExecuteNonQuery();

                        tempDataTable = sqlParam.Value.ToString();
                    }
                    catch (SqlException)
                    {
                        // On a SQL error, the command text is added to state and the exception is
                        // rethrown to the outer catch, which logs it.
                        state = state + " " + DataUtils.CommandToString(comm);
                        throw;
                    }
                    #endregion
                }

                // A missing table name or an empty table ends the run; the finally block still
                // logs completion and closes the connection.
                if (String.IsNullOrEmpty(tempDataTable))
                {
                    debugLog.Print("Экспорт - Ошибка. Не удалось получить таблицу с данными");
                    return;
                }
                // COUNT(*) comes back as int, so the cast holds; the table name is bracket-quoted
                // with ] doubled.
                if ((int) sqlCnn.ExecuteScalarFmt("SELECT COUNT(*) FROM [{0}]", tempDataTable.Replace("]", "]]")) < 1)
                {
                    debugLog.Print("Execute, VeerouteRemoveDeletedDocuments - Нет документов для удаления");
                    return;
                }

                //Кодировка из профиля экспорта
                Encoding enc = Encoding.GetEncoding(exportSchema.Encoding);

                #region 03 - Подготовка XML файла
                state = "03 - Подготовка XML файла";
                // Builds the delete request: an XML declaration with the export encoding's
                // BodyName ("utf-8" for UTF-8), a sessionID element holding the {0} placeholder,
                // and one order element per document.
                var xmlDocument = new XmlDocument();
                //<?xml version="1.0" encoding="UTF-8" standalone="yes"?>
                xmlDocument.AppendChild(xmlDocument.CreateXmlDeclaration("1.0", enc.BodyName, null));

                var apiRequestElement = (XmlElement)xmlDocument.AppendChild(xmlDocument.CreateElement("apiRequest"));

                ((XmlElement)apiRequestElement.AppendChild(xmlDocument.CreateElement("sessionID"))).InnerText = "{0}";

                // <orders>
                //   <order>
                //     <orderReference>3445134211</orderReference>
                //   </order>
                // </orders>
                var ordersElement = (XmlElement)apiRequestElement.AppendChild(xmlDocument.CreateElement("orders"));
                // Each row's [Номер/Дата_TMS] value becomes an orderReference, so two rows produce
                // two <order><orderReference>…</orderReference></order> entries.
                using (var ordersReader =
                    sqlCnn.ExecuteReaderFmt("SELECT [Номер/Дата_TMS] as docNo from [{0}]", tempDataTable.Replace("]", "]]")))
                {
                    while (ordersReader.Read())
                    {
                        ((XmlElement) ((XmlElement) ordersElement.AppendChild(
                            xmlDocument.CreateElement("order"))).
                         AppendChild(xmlDocument.CreateElement("orderReference"))).InnerText =
                            ordersReader["docNo"].ToString();
                    }
                }
                #endregion

                #region Отправка Запроса
                var credentials = GetCredentials(exchangeSchema);

                // The serialized document is the body template; its {0} receives the session ID.
                var dataTemplate = new StringTemplate { Template = xmlDocument.OuterXml, VariableNames = new string[] { "sessionID" } };

                var queue = new WebRequestQueue(debugLog);
                queue.AddRequest(VeerouteCreateSession(credentials));

                // Posts to orders/delete. tempDataTable is captured so the reply handler finalizes
                // the same documents that were listed.
                queue.AddRequest(new Request
                {
                    // https://rlo.veeroute.pro/doc/rest-api/typical-actions/#apipost2restdistribution-apiordersdelete
                    UriTemplate = new StringTemplate { Template = $"{credentials.Host}/rest/2/distribution-api/orders/delete", VariableNames = new[] { "sessionID" } },
                    DataTemplate = dataTemplate,
                    ContentType = "application/xml",
                    Callback = delegate (HttpWebResponse response, Dictionary<string, object> vars)
                    {
                        VeerouteRemoveDeletedDocuments_ResponceReceived(
                            sqlCnn,
                            exportSchema, 
                            tempDataTable, 
                            response, 
                            debugLog);
                    }
                });
                queue.ExecuteQueue();
                #endregion
            }
            catch (Exception exc)
            {
                debugLog.Print(
                    "Execute, VeerouteRemoveDeletedDocuments '{2}' - Exception [state - {0}] : {1}",
                    new object[]{state, exc, exportSchema.Name});
            }
            finally
            {
                debugLog.Print("Execute, VeerouteRemoveDeletedDocuments - Завершение");
                // Runs even on the early returns; Close on a connection that is already closed has
                // no effect.
                sqlCnn.Close();
            }
        }

        private static void VeerouteRemoveDeletedDocuments_ResponceReceived(
            SqlConnection sqlCnn, 
            MarketExportSchema exportSchema,
            string docsTable, 
            HttpWebResponse response,
            DebugLog debugLog)
        {
            #region Обработка результата
            // Ответ сервера
            var xmlFromResponse = RequestUtils.ReadResponseAsString(response);

            debugLog.Print("Удаление документов Завершение");

            // Наборы данных (Таблица/Представление для выборки, невыгруженные документы) 
            try
            {
                // Удаляем указание на кодировку потому что connection работает с utf8 а oru-8 нет
                if (xmlFromResponse.Contains("<?xml "))
                {
                    xmlFromResponse = xmlFromResponse.Substring(xmlFromResponse.IndexOf("?>") + 2);
                }

                // Output message of up to 300 characters, logged after the call.
                var resultMsg = new SqlParameter
                {
                    ParameterName = "@Сообщение",
                    SqlDbType = SqlDbType.VarChar,
                    Size = 300,
                    Direction = ParameterDirection.Output
                };
                int cnt = sqlCnn.ExecuteNonQuerySp(
                    "Экспорт_документов_в_XML_Завершение",
                    new SqlParameter("@Схема_экспорта", exportSchema.Id),
                    new SqlParameter("@Документы", docsTable),
                    new SqlParameter("@Вид_экспорта", "TMS"),
                    new SqlParameter("@Ответ", xmlFromResponse),
                    resultMsg,
                    new SqlParameter("@Удаленные", true)
                );
                // Closed here after the finalization call; the outer finally closes it again,
                // which has no effect.
                sqlCnn.Close();

                if (cnt < 0)
                {
                    debugLog.Print("Неудача. Ответ сервера:", new object[]{xmlFromResponse});
                }
                debugLog.Print(resultMsg.Value);
            }
            catch (Exception e)
            {
                debugLog.Print(
                    "Ошибка завершения удаления документов : {0}\n Ответ от сервера {1}",
                    new object[]{e, xmlFromResponse});
            }
            #endregion
        }
        #endregion


        #region Create request - Маршруты (Schedules)

        /// <summary>
        /// Export routes
        /// </summary>
        /// <param name="sqlCnn"></param>
        /// <param name="exchangeSchema"></param>
        /// <param name="exportSchema"></param>
        /// <param name="filePath"></param>
        /// <param name="tempTable"></param>
        /// <param name="parameters"></param>
        /// <param name="debugLog"></param>
        public static void VeerouteExportRoutes(SqlConnection sqlCnn, MarketExchangeSchema exchangeSchema,
                                                MarketExportSchema exportSchema, string filePath, string tempTable,
                                                List<MarketXmlParameter> parameters, DebugLog debugLog)
        {
            // Same flow as VeerouteExportDocuments, but the generated XML goes to schedules/import
            // and is finalized with kind "TMS Маршруты".
            var encoding = exportSchema.Encoding;
            try
            {
                // Кодировка из профиля экспорта
                Encoding enc = Encoding.GetEncoding(encoding);

                var queryParam = new MarketXmlParameter("Query", String.Empty);

                // Both parameters are appended to the caller's list, as in the document export.
                parameters.Add(new MarketXmlParameter("СхемаЭкспорта", exportSchema.Id));
                parameters.Add(queryParam); // Параметр Query — строка запроса, будет определена позже

                // The extension is replaced by a timestamp suffix; a path without a dot throws,
                // and the catch logs it.
                string modifiedFileName = filePath.Remove(filePath.LastIndexOf("."));
                var exFilePath =
                    $"{modifiedFileName}_{DateTime.Now.ToString("yyyyMMdd_HHmmss")}.xml";
                queryParam.Value = $"SELECT * FROM [{tempTable?.Replace("]", "]]")}]";

                var xmlGenerator = new XmlGenerator(parameters, enc, debugLog, exportSchema.DecimalSeparator);
                
                // 1 - Генерация xml
                if (!xmlGenerator.GenerateXml(sqlCnn, exportSchema.StructureId, exFilePath))
                    return;

                // 2 - Создание запросов на вставку
                VeerouteExportRoutes_CreateRequests(sqlCnn, exchangeSchema, exportSchema, tempTable, exFilePath, debugLog);
            }
            catch (Exception exc)
            {
                debugLog.Print(
                    "Execute, Veeroute Export - Exception: ОШИБКА выгрузки в Veeroute '{0}'",
                    new object[]{exc});
            }
        }

        /// <summary>
        /// Loads the generated route file into a body template with the session placeholder and
        /// queues it behind a new session.
        /// </summary>
        private static void VeerouteExportRoutes_CreateRequests(
            SqlConnection sqlCnn,
            MarketExchangeSchema exchangeSchema,
            MarketExportSchema exportSchema,
            string docsTable,
            string filePath,
            DebugLog debugLog)
        {
            var credentials = GetCredentials(exchangeSchema);

            var dataTemplate = new StringTemplate();

            // Doubling the braces keeps literal braces intact, and the empty <sessionID /> element
            // becomes the {0} slot.
            using (var streamReader = new StreamReader(filePath))
            {
                // Updating session id in the request
                dataTemplate.Template = streamReader.ReadToEnd().Replace("{", "{{").Replace("}", "}}")
                    .Replace("<sessionID />", "<sessionID>{0}</sessionID>");
                dataTemplate.VariableNames = new[] { "sessionID" };
            }

            var queue = new WebRequestQueue(debugLog);
            queue.AddRequest(VeerouteCreateSession(credentials));
            queue.AddRequest(new Request
            {
                UriTemplate = new StringTemplate
                {
                    Template = $"{credentials.Host}/rest/2/distribution-api/schedules/import",
                    VariableNames = new[] { "sessionID" }
                },
                DataTemplate = dataTemplate,
                ContentType = "application/xml",
                Callback = (response, vars) =>
                {
                    VeerouteExportRoutes_ResponseRecieved(
                        sqlCnn,
                        exportSchema, 
                        response, 
                        docsTable,
                        debugLog);
                }
            });
            queue.ExecuteQueue();
        }

        /// <summary>
        /// Logs the whole reply, or "&lt;null&gt;" when there is none, before the null check; a
        /// null reply ends without finalization.
        /// </summary>
        private static void VeerouteExportRoutes_ResponseRecieved(
            SqlConnection sqlCnn,
            MarketExportSchema exportSchema, 
            HttpWebResponse response,
            string docsTable,
            DebugLog debugLog)
        {
            // Ответ сервера
            var xmlFromResponse = RequestUtils.ReadResponseAsString(response);

            debugLog.Print("Экспорт маршрутных листов. Ответ = {0}", new object[]{xmlFromResponse??"<null>"});
            if (xmlFromResponse == null)
            {
                return;
            }

            debugLog.Print("Экспорт маршрутов Завершение");

            // Наборы данных (Таблица/Представление для выборки, невыгруженные документы) 
            try
            {
                // Удаляем указание на кодировку потому что connection работает с utf8 а oru-8 нет
                if (xmlFromResponse.Contains("<?xml "))
                {
                    xmlFromResponse = xmlFromResponse.Substring(xmlFromResponse.IndexOf("?>") + 2);
                }

                // Same finalization procedure as the document export, but it passes kind "TMS
                // Маршруты" instead of "TMS".
                var resultMsg = DbUtils.NewOutputStringSqlParameter(300, "@Сообщение");
                int cnt = sqlCnn.ExecuteNonQuerySp(
                    "Экспорт_документов_в_XML_Завершение",
                    new SqlParameter("@Схема_экспорта", exportSchema.Id),
                    new SqlParameter("@Документы", docsTable),
                    new SqlParameter("@Вид_экспорта", "TMS Маршруты"),
                    new SqlParameter("@Ответ", xmlFromResponse),
                    resultMsg
                );
                sqlCnn.Close();

                if (cnt < 0)
                {
                    debugLog.Print("Неудача. Ответ сервера:", new object[]{xmlFromResponse});
                }
                debugLog.Print(resultMsg.Value);
            }
            catch (Exception e)
            {
                debugLog.Print("Ошибка завершения экспорта документов : {0}\n Ответ от сервера {1}",
                    new object[]{e, xmlFromResponse});
            }
        }
        #endregion

    }
}
