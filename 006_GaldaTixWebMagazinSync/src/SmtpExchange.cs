/*
 * Sends shop e-mail through SmtpManager while keeping every pending letter in the wm_SMTP table
 * until it is confirmed sent. SendEmail first stores the letter and gets its row key, then builds
 * an EmailJob and passes it to AddJob and StartJob. LoadJobs rebuilds jobs from a shop's stored
 * rows, using that shop's current SMTP settings. When SmtpManager finishes a job it calls
 * EmailCompletedHandler, which removes the job, logs the outcome and deletes the row only on
 * success, so cancelled or failed letters stay stored for a later LoadJobs.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Net.Mail;
using GaldaTix.Utils;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Net;

namespace GaldaTix.WebMagazinSync 
{
	public sealed class SmtpExchange : WebMagazinExchange<EmailJob>
    {
        private readonly SmtpManager _smtpManager = new SmtpManager();
        
        public void SendEmail(string marketBaseName, WebMagazin webMagazin, string to, string subject, string body)
        {
            // The row is written before sending so the letter survives a failed or interrupted
            // send; if the insert throws, nothing is queued and the exception reaches the caller.
            int insertedId = InsertToWmSmtp(marketBaseName, webMagazin, to, subject, body);
            EmailJob emailJob = new EmailJob(marketBaseName, webMagazin.Cod, webMagazin.SmtpServer,
                webMagazin.SmtpPort, webMagazin.SmtpFrom, webMagazin.SmtpKey, to, subject, body,
                EmailCompletedHandler, insertedId,
                webMagazin.IsSslEnabled);
            AddJob(emailJob);
            StartJob(emailJob);
        }
		
		protected override IEnumerable<EmailJob> LoadJobs(string marketBaseName, WebMagazin webMagazin)
		{
            List<EmailJob> jobs = new List<EmailJob>();
            // Errors are logged, not thrown; rows read before a failure stay in the returned list,
            // so the list may be partial.
            try
            {
                using (SqlConnection msSqlCn = DbUtils.CreateServiceConnection(marketBaseName))
                {
                    msSqlCn.Open();
                    using(SqlDataReader msSqlDr = MsSqlExtension.ExecuteReader(msSqlCn, @"
                SELECT  [Код записи],
                        Кому,
                        Тема,
                        Письмо
                FROM    wm_SMTP
                WHERE   ([Код веб магазина] =   @idWebMagazin)", new SqlParameter("@idWebMagazin", webMagazin.Cod)))
                    {
                        while (msSqlDr.Read())
                        {
                            // The SMTP server, port, sender, key and SSL flag come from
                            // webMagazin, not from the row, so reloaded letters use the shop's
                            // settings at load time.
                            jobs.Add(new EmailJob(marketBaseName, webMagazin.Cod, webMagazin.SmtpServer, 
                                        webMagazin.SmtpPort, webMagazin.SmtpFrom, webMagazin.SmtpKey,
                                        (string)msSqlDr["Кому"], (string)msSqlDr["Тема"], (string)msSqlDr["Письмо"],
                                        EmailCompletedHandler,
                                        (int)msSqlDr["Код записи"],
                                        webMagazin.IsSslEnabled));
                        }
                        msSqlDr.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                Service.Log.WriteException(ex, @"Ошибка загрузки заданий - email для Веб магазина '{0}'(код {1}) База '{2}'", webMagazin.Name, webMagazin.Cod, marketBaseName);
            }
            return jobs;
		}
		
		protected override void StartJob(EmailJob exchangeJob)
		{
            // StartJob and StopJob only forward the job to SmtpManager's AddJobs and RemoveJob.
            _smtpManager.AddJobs(exchangeJob);
		}
		
		protected override void StopJob(EmailJob exchangeJob)
		{
            _smtpManager.RemoveJob(exchangeJob);
		}

		
		private void EmailCompletedHandler(EmailJobResult result)
		{
            // result.EmailJob holds the IEmailJob given to SmtpManager; the cast recovers the
            // EmailJob with its database name and record key.
            EmailJob job = result.EmailJob as EmailJob;
            // The job leaves the exchange's tracking before anything is logged, whatever the
            // outcome.
            RemoveJob(job);
            if (result.Canceled)
            {
                using (ILog log = Service.Log.BeginContext())
                {
                    log.WriteLine(@"Отправка письма отменена для:");
                    log.WriteLine(@"База: {0}", job.MarketBaseName);
                    log.WriteLine(@"Веб магазин: '{0}'", job.IdWebMagazin);
                    log.WriteLine(@"Номер письма: {0}", job.IdRecord);
                    log.WriteLine(@"Тема: {0}", job.Subject);
                }
            }
            else if (result.Exception != null)
            {
                // Failures go both to the service log and to the Windows event log; cancellations
                // and successes go only to the service log.
                var sb = new System.Text.StringBuilder();
                sb.AppendFormat("Ошибка подтверждения отправки письма").AppendLine();
                sb.AppendFormat(@"База: {0}", job.MarketBaseName).AppendLine();
                sb.AppendFormat(@"Веб магазин: '{0}'", job.IdWebMagazin).AppendLine();
                sb.AppendFormat(@"Номер письма: {0}", job.IdRecord).AppendLine();
                sb.AppendFormat(@"Тема: {0}", job.Subject).AppendLine();
                sb.AppendFormat(@"Исключение: {0}", result.Exception).AppendLine();
                Service.Log.WriteLine(sb.ToString());
                ServiceEventLog.Error(sb.ToString());
            }
            else
            {
                using (ILog log = Service.Log.BeginContext())
                {
                    log.WriteLine(@"Письмо отправленно:");
                    log.WriteLine(@"База: {0}", job.MarketBaseName);
                    log.WriteLine(@"Веб магазин: '{0}'", job.IdWebMagazin);
                    log.WriteLine(@"Номер письма: {0}", job.IdRecord);
                    log.WriteLine(@"Тема: {0}", job.Subject);
                }
            }
            try
            {
                // Only a successful send deletes the wm_SMTP row; a failure here is reported like
                // a send error, but the letter stays stored, so a later LoadJobs may queue it
                // again.
                if (!result.Canceled && result.Exception == null)
                    DeleteFromWmSmtp(job);
            }
            catch (Exception ex)
            {
                var sb = new System.Text.StringBuilder();
                sb.AppendFormat("Ошибка подтверждения отправки письма").AppendLine();
                sb.AppendFormat(@"База: {0}", job.MarketBaseName).AppendLine();
                sb.AppendFormat(@"Веб магазин: '{0}'", job.IdWebMagazin).AppendLine();
                sb.AppendFormat(@"Номер письма: {0}", job.IdRecord).AppendLine();
                sb.AppendFormat(@"Тема: {0}", job.Subject).AppendLine();
                sb.AppendFormat(@"Исключение: {0}", ex).AppendLine();
                Service.Log.WriteLine(sb.ToString());
                ServiceEventLog.Error(sb.ToString());
            }
		}
		
		
		private static int InsertToWmSmtp(string marketBaseName, WebMagazin webMagazin, string to, string subject, string body)
		{
            using (SqlConnection msSqlCn = DbUtils.CreateServiceConnection(marketBaseName))
            {
                msSqlCn.Open();
                using(SqlDataReader msSqlDr = MsSqlExtension.ExecuteReader(msSqlCn, @"
                INSERT INTO wm_SMTP
                            ([Код веб магазина],
                             Кому,
                             Тема,
                             Письмо)
                VALUES      (@idWebMagazin,
                             @to,
                             @subject,
                             @body);
                SELECT      SCOPE_IDENTITY();", 
                new SqlParameter("@idWebMagazin", webMagazin.Cod),
                new SqlParameter("@to", to),
                new SqlParameter("@subject", subject),
                new SqlParameter("@body", body)))
                {
                    try 
                    {
                        if (msSqlDr.Read())
                        {
                            // SCOPE_IDENTITY() returns a numeric value that the reader gives as
                            // decimal, so it is unboxed to decimal before the cast to int.
                            return (int)(decimal)msSqlDr[0];
                        }    
                        // Without a result row the key cannot be known, so the letter is not
                        // queued.
                        throw new Exception("Ошибка добавления нового письма.");
                    }
                    finally
                    {
                        msSqlDr.Close();
                    }
                }
            }
		}
		
		private static void DeleteFromWmSmtp(EmailJob emailJob)
		{
            using (SqlConnection msSqlCn = DbUtils.CreateServiceConnection(emailJob.MarketBaseName))
            {
                msSqlCn.Open();
                // Deletes by the record key carried in the job, so only the letter that was sent
                // is removed.
                MsSqlExtension.ExecuteNonQuery(msSqlCn, CommandType.Text, @"
                DELETE FROM wm_SMTP
                WHERE       ([Код записи]   =   @idRecord)", new List<SqlParameter> {new SqlParameter("@idRecord", emailJob.IdRecord)});
            }
		}
        
        protected override void Dispose(bool disposing)
        {
            _smtpManager.Dispose();
            base.Dispose(disposing);
        }
	}
}
