/*
 * Downloads attachment files for web shops from FTP into a local folder tree and confirms each one
 * in the market database and in the shop's MySQL database. Pending downloads are [wm_ФТП_обмен]
 * rows of type 'получение': DownloadFiles replays a shop's stored rows, while the public
 * DownloadFile adds a row first. Each download is an FtpManager job finished by an
 * FtpCompletedAction. Running jobs sit in ftpJobs, keyed by lowercased base name and shop id, so
 * duplicates are skipped and RemoveJobs can cancel a shop's downloads. StopExchange sets an event
 * that makes later completions discard their files.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using System.IO;
using System.Net;
using System.Threading;
using System.Transactions;
using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.IO;
using GaldaTix.Utils.Net;

namespace GaldaTix.WebMagazinSync 
{
	public sealed class FtpExchange
	{
        private readonly FtpManager ftpManager;
		
		public FtpExchange(FtpManager ftpManager)
		{
			this.ftpManager = ftpManager;
		}
		
		/// <summary>
		/// Polls stopEvent without blocking; since nothing resets the event, this stays true after
		/// the first StopExchange.
		/// </summary>
		private bool IsStopping
		{
			get {return stopEvent.WaitOne(0, false);}
		}
        
        public void StopExchange()
        {
            stopEvent.Set();
        }
        
        public void DownloadFiles(string marketBaseName, WebMagazin webMagazin)
        {
            // Any exception, including one from a single row, ends the loop and is only logged, so
            // the remaining rows wait for the next call.
            try
            {
                using (SqlConnection cn = DbUtils.CreateServiceConnection(marketBaseName))
                {
                    cn.Open();
                    
                    try
                    {
                        using (SqlDataReader msSqlDr = MsSqlExtension.ExecuteReaderFmt(cn, @"
                            SELECT  [Код записи],
                                    [Удаленное имя файла],
                                    [Локальное имя файла],
                                    [GUID в таблице]
                            FROM    [wm_ФТП_обмен]  WITH (NOLOCK)
                            WHERE   [Код веб магазина]  =   {0}         AND
                                    [Тип обмена]        =   'получение' ", webMagazin.Cod
                        ))
                        {
                            while (msSqlDr.Read())
                            {
                                // Each stored row already has its key, so the private overload is
                                // used and no new row is inserted.
                                DownloadFile(
                                    marketBaseName, 
                                    webMagazin,
                                    (int)msSqlDr["Код записи"],
                                    (string)msSqlDr["Удаленное имя файла"], 
                                    (string)msSqlDr["Локальное имя файла"], 
                                    (string)msSqlDr["GUID в таблице"]);
                            }
                            msSqlDr.Close();
                        }
                    }
                    finally 
                    {
                        cn.Close();
                        cn.Dispose();
                    }
                    
                }
            }
            catch (Exception ex)
            {
                Service.Log.WriteException(ex, "DownloadFiles");
            }
        }
		
		public void DownloadFile(string marketBaseName, WebMagazin webMagazin, string ftpFileName, string localFileName, string guid)
		{
			try
			{
				using (SqlConnection cn = DbUtils.CreateServiceConnection(marketBaseName))
				{
					cn.Open();
					
					try
					{
				        int idFile;
					    // The row is stored before the download starts, so DownloadFiles replays
					    // it if this run does not finish; its SCOPE_IDENTITY() key, read as
					    // decimal, becomes idFile.
					    using(SqlDataReader msSqlDr = MsSqlExtension.ExecuteReader(cn, 
                            @"
                            INSERT INTO [wm_ФТП_обмен]
                                        ([Код веб магазина], 
                                         [Тип обмена], 
                                         [Удаленное имя файла], 
                                         [Локальное имя файла],
                                         [GUID в таблице])
                            VALUES
                                        (@Код_веб_магазина, 
                                         'получение', 
                                         @Удаленное_имя_файла, 
                                         @Локальное_имя_файла,
                                         @GUID_в_таблице);
                            SELECT      SCOPE_IDENTITY();", 
                            new SqlParameter("@Код_веб_магазина", webMagazin.Cod),
                            new SqlParameter("@Удаленное_имя_файла", ftpFileName),
                            new SqlParameter("@Локальное_имя_файла", localFileName),
                            new SqlParameter("@GUID_в_таблице", guid)))
                        {
                            if (msSqlDr.Read())
                            {
                                idFile = (int)(decimal)msSqlDr[0];
                            }
                            else
                            {
                                // Without a key the completion could not delete the row later, so
                                // the download is not started; the exception is caught and logged
                                // below.
                                throw new Exception("Ошибка добавления нового файла для скачивания");   
                            }
                            msSqlDr.Close();
                        }
                        
                        DownloadFile(marketBaseName, webMagazin, idFile, ftpFileName, localFileName, guid);
					}
					finally
					{
						cn.Close();
						cn.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				Service.Log.WriteException(ex, "DownloadFile");
			}
		}
		
		private void DownloadFile(string marketBaseName, WebMagazin webMagazin, int idFile, string ftpFileName, string localFileName, string guid)
		{
            // If a job with the same remote name, local name and GUID is already running for this
            // base and shop, this call does nothing.
            if (ExsistJob(marketBaseName, webMagazin.Cod, ftpFileName, localFileName, guid))
                return;
            // The file is downloaded under a temporary name and moved into place only after
            // success, so a partial download never appears under the local directory.
            string tempFileName = Path.GetTempFileName();
            Uri ftpUrl = AttachmentUrl(webMagazin.FtpUrl, webMagazin.FtpDirectory, webMagazin.FtpPort, ftpFileName);
            FtpConnectionInfo ftpConnectionInfo = new FtpConnectionInfo(webMagazin.FtpUrl, webMagazin.FtpDirectory,
                    webMagazin.FtpPort, webMagazin.FtpLogin, webMagazin.FtpPassword);

            FtpCompletedAction action = new FtpCompletedAction(this,
                    marketBaseName, webMagazin.LocalDirectory, webMagazin.ToMySqlInfo(),
                    ftpConnectionInfo,
                    idFile, tempFileName, localFileName, guid, ftpFileName, webMagazin.Cod);

            // The completion handler receives the FtpJobResult; the returned FtpJob is kept so
            // that RemoveJobs can cancel it.
            FtpJob ftpJob = ftpManager.DownloadFile(ftpUrl, tempFileName, ftpConnectionInfo.Credential,
               action.FtpCompletedHandler);
            AddFtpJob(marketBaseName, webMagazin.Cod, new FtpJobInfo(ftpJob, action));
		}
		
		// Адрес вложения на FTP; порт, кроме 0 (не задан) и 21, входит в адрес, как при проверке FTP в менеджере.
		private static Uri AttachmentUrl(string ftpUrl, string ftpDirectory, int port, string fileName)
		{
			UriBuilder url = new UriBuilder(ftpUrl + ftpDirectory + "att/" + fileName);
			if (port != 0 && port != 21)
				url.Port = port;
			return url.Uri;
		}
		
		private bool ExsistJob(string baseName, int idWebMagazin, string ftpFileName, string localFileName, string guid)
		{
		    lock (syncFtpJobs)
		    {
                Dictionary<int, List<FtpJobInfo>> webMagazinJobs;
                if (!ftpJobs.TryGetValue(baseName.ToLower(), out webMagazinJobs))
                    return false;
                List<FtpJobInfo> jobs;
                if (!webMagazinJobs.TryGetValue(idWebMagazin, out jobs))
                    return false;
                foreach (FtpJobInfo jobInfo in jobs)
                {
                    FtpCompletedAction jobAction = jobInfo.CompletedAction;
                    // All three strings must be equal by CompareTo; matching on only two of them
                    // is not enough.
                    if (ftpFileName.CompareTo(jobAction.RemoteFileName) == 0 &&
                        localFileName.CompareTo(jobAction.LocalFileName) == 0 &&
                        guid.CompareTo(jobAction.GuidTovar) == 0)
                        return true;
                }
                return false;
		    }
		}
		
		private void AddFtpJob(string baseName, int idWebMagazin, FtpJobInfo ftpJobInfo)
		{
		    lock (syncFtpJobs)
		    {
                Dictionary<int, List<FtpJobInfo>> webMagazinJobs;
                // Lowercasing the base name makes keys case-insensitive, the same way as in
                // ExsistJob, RemoveJobs and RemoveJob.
                if (!ftpJobs.TryGetValue(baseName.ToLower(), out webMagazinJobs))
                {
                    webMagazinJobs = new Dictionary<int, List<FtpJobInfo>>();
                    ftpJobs.Add(baseName.ToLower(), webMagazinJobs);
                }
                List<FtpJobInfo> jobs;
                if (!webMagazinJobs.TryGetValue(idWebMagazin, out jobs))
                {
                    jobs = new List<FtpJobInfo>();
                    webMagazinJobs.Add(idWebMagazin, jobs);
                }
                jobs.Add(ftpJobInfo);
		    }
		}
        
        /// <summary>
        /// Maps lowercased base name to shop id to running jobs. Containers are created on first
        /// add and removed when emptied, and every read and write goes through lock(syncFtpJobs).
        /// </summary>
        private readonly Dictionary<string, Dictionary<int, List<FtpJobInfo>>> ftpJobs =
            new Dictionary<string, Dictionary<int, List<FtpJobInfo>>>();
 
        private readonly object syncFtpJobs = new object(); 

        /// <summary>
        /// Manual reset: once set, the event stays signalled, so every completion after
        /// StopExchange sees IsStopping.
        /// </summary>
        private readonly ManualResetEvent stopEvent = new ManualResetEvent(false);

        public void RemoveJobs(string baseName, int idWebMagazin)
        {
            lock (syncFtpJobs)
            {
                Dictionary<int, List<FtpJobInfo>> webMagazinJobs;
                if (!ftpJobs.TryGetValue(baseName.ToLower(), out webMagazinJobs))
                    return;
                List<FtpJobInfo> jobs;
                if (webMagazinJobs.TryGetValue(idWebMagazin, out jobs))
                {
                    foreach (FtpJobInfo jobInfo in jobs)
                    {
                         if (jobInfo.CompletedAction.IdWebMagazin == idWebMagazin)
                        {
                            // The whole shop entry is removed just below, so if a cancelled job's
                            // handler later calls RemoveJob, it finds no entry and returns.
                            jobInfo.FtpJob.Cancel();
                        }
                    }
                    webMagazinJobs.Remove(idWebMagazin);
                }
                // The base entry is dropped once it has no shop left, so ftpJobs keeps no empty
                // containers.
                if (webMagazinJobs.Count == 0)
                    ftpJobs.Remove(baseName.ToLower());
            }
        }        

        // Закачка завершилась: из отслеживания убирается только её задание, остальные закачки магазина идут дальше.
        private void RemoveJob(string baseName, int idWebMagazin, FtpCompletedAction completedAction)
        {
            lock (syncFtpJobs)
            {
                Dictionary<int, List<FtpJobInfo>> webMagazinJobs;
                List<FtpJobInfo> jobs;
                if (!ftpJobs.TryGetValue(baseName.ToLower(), out webMagazinJobs) || !webMagazinJobs.TryGetValue(idWebMagazin, out jobs))
                    return;
                // Matching is by reference to this action, so a different job with equal file
                // names is left alone.
                jobs.RemoveAll(jobInfo => jobInfo.CompletedAction == completedAction);
                if (jobs.Count == 0)
                    webMagazinJobs.Remove(idWebMagazin);
                if (webMagazinJobs.Count == 0)
                    ftpJobs.Remove(baseName.ToLower());
            }
        }
        
        
        /// <summary>
        /// Pairs the FtpManager job, used for cancelling, with its completion action, used for
        /// matching in ExsistJob and RemoveJob.
        /// </summary>
        private sealed class FtpJobInfo
        {
            public FtpJobInfo(FtpJob ftpJob, FtpCompletedAction completedAction)
            {
                FtpJob = ftpJob;
                CompletedAction = completedAction;
            }
            
            public FtpJob FtpJob {get; private set;}
            public FtpCompletedAction CompletedAction {get; private set;}
        }
        
		/// <summary>
		/// Holds everything needed after the download ends: where to move the temporary file, which
		/// rows to confirm or delete, and how to reach the FTP server to delete the remote file.
		/// </summary>
		private sealed class FtpCompletedAction
		{
            private readonly FtpExchange ftpExchange;
            private readonly FtpConnectionInfo ftpConnectionInfo;
            private readonly string guidTovar;
            private readonly int idFile;
            private readonly string localDirectory;
            private readonly string localFileName;
            private readonly string marketBaseName;
            private readonly MySqlInfo mySqlInfo;
            private readonly string remoteFileName;
            private readonly string tempFileName;
            private readonly int idWebMagazin;
		    
		    public FtpCompletedAction(FtpExchange ftpExchange, 
		        string marketBaseName, string localDirectory, MySqlInfo mySqlInfo,
		        FtpConnectionInfo ftpConnectionInfo, 
		        int idFile, string tempFileName, string localFileName, string guidTovar, string remoteFileName, int idWebMagazin)
		    {
		        this.ftpExchange = ftpExchange;
	            this.marketBaseName = marketBaseName;
	            this.localDirectory = localDirectory;
	            this.mySqlInfo = mySqlInfo;
	            this.ftpConnectionInfo = ftpConnectionInfo;
	            this.idFile = idFile;
	            this.tempFileName = tempFileName;
	            this.localFileName = localFileName; 
	            this.guidTovar = guidTovar;
	            this.remoteFileName = remoteFileName;
	            this.idWebMagazin = idWebMagazin;
		    }
		    
		    public int IdWebMagazin
		    {
		        get {return idWebMagazin;}
		    }
		    
		    public string RemoteFileName
		    {
		        get {return remoteFileName;}
		    }
		    public string LocalFileName
		    {
		        get {return localFileName;}
		    }
		    public string GuidTovar
		    {
		        get {return guidTovar;}
		    }
		    
		    public void FtpCompletedHandler(FtpJobResult result)
		    {
                // On stop, the temporary file is deleted but neither the job entry nor the
                // [wm_ФТП_обмен] row is removed, so the row remains for a later DownloadFiles.
                if (ftpExchange.IsStopping)
                {
                    Utils.DeleteFileSilent(tempFileName);
                    Service.Log.WriteLine("Закачка отменена для файла '{0}' т.к. остановка службы", localFileName);
                    return;
                }
                
                // Cancelled and failed downloads drop the job and the temporary file; the row
                // stays stored, since only the success path below deletes it.
                if (result.Canceled)
                {
                    ftpExchange.RemoveJob(marketBaseName, idWebMagazin, this);
                    Utils.DeleteFileSilent(tempFileName);
                    Service.Log.WriteLine("Закачка отменена для файла '{0}'", localFileName);
                    return;
                }
                
                if (result.Exception != null)
                {
                    ftpExchange.RemoveJob(marketBaseName, idWebMagazin, this);
                    Utils.DeleteFileSilent(tempFileName);
                    Service.Log.WriteException(result.Exception, "Ошибка закачки файла '{0}' ({1})", localFileName, remoteFileName);
                    return;
                }
                
                // The target is localDirectory, then guidTovar, then localFileName; the last two
                // come from data, so the path is checked before anything is written.
                string fileDirectory = Path.Combine(localDirectory, guidTovar);
                string fileName = Path.Combine(fileDirectory, localFileName);
                
                try
                {
                    // Example: localDirectory 'C:\files', guidTovar '..' and localFileName 'a.jpg'
                    // resolve to 'C:\a.jpg', which is outside 'C:\files\', so the path is
                    // rejected. The second check, against fileDirectory, also rejects a
                    // localFileName such as '..\other\a.jpg' that climbs out of its own GUID
                    // folder.
                    if (!IsInsideDirectory(localDirectory, fileName) || !IsInsideDirectory(fileDirectory, fileName))
                        throw new InvalidOperationException(
                            string.Format("Путь '{0}' выходит за пределы директории '{1}'", fileName, localDirectory));
                    Directory.CreateDirectory(fileDirectory);
                    // File.Move fails if the target already exists; that error lands in the catch
                    // below like any other move error.
                    File.Move(tempFileName, fileName);
                }
                catch (Exception ex)
                {
                    ftpExchange.RemoveJob(marketBaseName, idWebMagazin, this);
                    Utils.DeleteFileSilent(tempFileName);
                    string msg = string.Format("Ошибка создания директории '{0}' перемещения файла '{1}' => '{2}'",
                                fileDirectory, tempFileName, fileName);
                    Service.Log.WriteException(ex, msg);
                    return;
                }
                
                try
                {
                    using (SqlConnection cn = DbUtils.CreateServiceConnection(this.marketBaseName))
                    {
                        cn.Open();
                        try
                        {
                            // A null connection is turned into an exception so the shared catch
                            // below logs it and removes the moved file.
                            using (MySqlConnection mycn = DbUtils.OpenMySqlConnection(DbUtils.MySqlConnectionOpenTimeout, 5, Service.Log, this.mySqlInfo))
                            {
                                if ((object)mycn == null)
                                    throw new Exception("Не могу соединится MySql сервером");

                                try
                                {
                                    // The three statements run inside one TransactionScope, and
                                    // Complete is called only after all of them succeed: record
                                    // the file in [Файлы], delete its [wm_ФТП_обмен] row and mark
                                    // it `скачан` in MySQL. The file kind 8 in the insert is the
                                    // same value the MySQL update filters on.
                                    using (TransactionScope scope = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
                                    {
                                        MsSqlExtension.ExecuteNonQuery(cn, @"
                                            INSERT INTO [Файлы]
                                                        ([GUID в таблице],
                                                         [Код вида файла],
                                                         [Название файла], 
                                                         Путь)
                                            VALUES      (@GUID_в_таблице, 
                                                         8,
                                                         @Название_файла,
                                                         @Путь)", 
                                            new SqlParameter("@GUID_в_таблице", guidTovar),
                                            new SqlParameter("@Название_файла", localFileName),
                                            new SqlParameter("@Путь", fileName)
                                        );
                                            
                                        MsSqlExtension.ExecuteNonQueryFmt(cn, @"
                                            DELETE FROM [wm_ФТП_обмен]
                                            WHERE       [Код записи]    =   {0}", idFile);

                                        // The MySQL text receives its values through format
                                        // placeholders, so both values go through
                                        // EscapeMySqlString first.
                                        MySqlExtension.ExecuteNonQuery(mycn, @"
                                            UPDATE  `файлы`
                                            SET     `скачан`            =   1
                                            WHERE   `guid_в_таблице`    =   '{0}'   AND
                                                    `имя_на_фтп`        =   '{1}'   AND
                                                    `тип_файла`         =   8",
                                            EscapeMySqlString(guidTovar), EscapeMySqlString(remoteFileName));

                                        scope.Complete();
                                    }
                                }
                                finally
                                {
                                    DbUtils.SafeCloseConnection(mycn);
                                }
                            }
                            // This is reached only after the transaction block ends without error;
                            // the remote file is then deleted without letting an FTP error affect
                            // the result.
                            DeleteFtpFileSilent();
                        }
                        finally
                        {
                            DbUtils.SafeCloseConnection(cn);
                        }
                    }
                    Service.Log.WriteLine("Файл '{0}' скачан как '{1}'", localFileName, fileName);
                }
                catch (Exception ex) 
                {
                    // The moved file is deleted so that no local copy stays without its
                    // confirmation.
                    Service.Log.WriteException(ex, "Ошибка подтверждения скачивания файла в базе Маркета или в базе MySql");
                    Utils.DeleteFileSilent(fileName);
                }
                
                // Both success and confirmation failure end here, releasing the job entry.
                ftpExchange.RemoveJob(marketBaseName, idWebMagazin, this);
		    }

            private static bool IsInsideDirectory(string baseDirectory, string path)
            {
                // Both paths are made absolute, which resolves '..' parts; an empty base means the
                // current directory.
                string basePath = Path.GetFullPath(string.IsNullOrEmpty(baseDirectory) ? "." : baseDirectory);
                // The trailing separator keeps 'C:\files2\a' from passing as inside 'C:\files'.
                if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                    basePath += Path.DirectorySeparatorChar;
                string fullPath = Path.GetFullPath(path);
                // The comparison is ordinal and ignores case.
                return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
            }

            private static string EscapeMySqlString(string value)
            {
                // Backslashes and single quotes are both doubled, so a'b\c becomes a''b\\c inside
                // the quoted literal; null stays null.
                return value == null ? null : value.Replace("\\", "\\\\").Replace("'", "''");
            }
		    
			/// <summary>
			/// Builds the same att/ URL as the download and deletes the remote file with the shop's
			/// credentials; any exception is swallowed.
			/// </summary>
			private void DeleteFtpFileSilent()
			{
				try
				{
					Uri ftpFileUrl = AttachmentUrl(ftpConnectionInfo.FtpUrl, ftpConnectionInfo.FtpDirectory, ftpConnectionInfo.Port, this.remoteFileName);
					NetworkCredential credentials = new NetworkCredential(ftpConnectionInfo.FtpUserName, ftpConnectionInfo.FtpUserPassword);
					FtpManager.DeleteFile(ftpFileUrl, credentials);
				}
				catch 
				{
				}
			}
		}
	}
}
