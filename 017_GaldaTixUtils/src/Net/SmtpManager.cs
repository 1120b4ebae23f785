/*
 * Sends queued email jobs one at a time from a single background thread. AddJobs enqueues a job
 * and signals newOrCheckJobEvent. The thread then dequeues a job when none is in flight, builds an
 * SmtpClient and starts SendAsync. The client's completion handler, or an exception while
 * starting, sets sendCompletedEvent. The thread then reports to the job's Completed callback on
 * the thread pool, clears the in-flight state and signals itself to take the next job. Methods
 * that touch both the queue and the in-flight job take syncJobs before syncEmail.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net;
using System.Net.Mail;
using System.Threading;
using GaldaTix.Utils.Cryptography;

namespace GaldaTix.Utils.Net
{
    /// <summary>
    /// Класс SMTP менеджера для асинхронной обработки писем.
    /// </summary>
    public sealed class SmtpManager : IDisposable
    {
        private bool disposed;
        private readonly Thread thread;
        private readonly ManualResetEvent stopThreadEvent = new ManualResetEvent(false);
        private readonly ManualResetEvent sendCompletedEvent = new ManualResetEvent(false);
        private readonly ManualResetEvent newOrCheckJobEvent = new ManualResetEvent(false);
        private readonly Queue<IEmailJob> queueJobs = new Queue<IEmailJob>();
        private readonly object syncJobs = new object();
        private readonly object syncEmail = new object();
        /// <summary>
        /// Holds the job being sent, or null when idle. Along with smtpClient, sendMessageException
        /// and completedEventArgs, it is guarded by syncEmail and cleared in SendCompleted.
        /// </summary>
        private IEmailJob email;
        private SmtpClient smtpClient;
        /// <summary>
        /// Written by the SmtpClient completion handler, then read on the manager thread once
        /// sendCompletedEvent is seen.
        /// </summary>
        private AsyncCompletedEventArgs completedEventArgs;
        private Exception sendMessageException;

        private static readonly TimeSpan WaitStopTimeout = TimeSpan.FromMilliseconds(500);

        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="SmtpManager"/>.
        /// </summary>
        public SmtpManager()
        {
            thread = new Thread(ThreadBody) {IsBackground = true, Name = "SmtpManager"};
            thread.Start();
        }

        ~SmtpManager()
        {
            DisposeCore();
        }

        /// <summary>
        /// Добавить задание в список.
        /// </summary>
        /// <param name="newJob">
        /// Задание для добавления в список.
        /// </param>
        /// <exception cref="SmtpManagerException">
        /// Задание уже добавлено или уже выполняется.
        /// </exception>
        public void AddJobs(IEmailJob newJob)
        {
            if (disposed)
                throw new ObjectDisposedException("SmtpManager уже освобожден.");

            lock (syncJobs)
            {
                lock (syncEmail)
                {
                    if (queueJobs.Contains(newJob))
                        throw new SmtpManagerException("Задание уже добавлено.");

                    // A job counts as running only while a client exists for it, from
                    // CheckSendJobs picking it until SendCompleted clears it.
                    if (smtpClient != null && ReferenceEquals(email, newJob))
                        throw new SmtpManagerException("Задание уже выполняется.");

                    queueJobs.Enqueue(newJob);
                    newOrCheckJobEvent.Set();
                }
            }
        }

        /// <summary>
        /// Удалить задание из списка.
        /// </summary>
        /// <param name="oldJob">
        /// Задание для удаления из списка.
        /// </param>
        /// <exception cref="ObjectDisposedException">
        /// SMTP менеджер уже освобожден.
        /// </exception>
        public void RemoveJob(IEmailJob oldJob)
        {
            if (disposed)
                throw new ObjectDisposedException("SmtpManager уже освобожден.");

            lock (syncJobs)
            {
                lock (syncEmail)
                {
                    // Прерываем выполнение задания
                    if (email != null && ReferenceEquals(email, oldJob) && !sendCompletedEvent.WaitOne(0, false))
                    {
                        // Nothing is removed here. SmtpClient still raises SendCompleted with a
                        // canceled result, so the job's Completed callback runs through the usual
                        // path.
                        smtpClient.SendAsyncCancel();
                        return;
                    }
                }

                if (!queueJobs.Contains(oldJob))
                    return;

                // Rebuilds the queue without any reference to the job, keeping the rest in order.
                var old = queueJobs.ToArray();
                queueJobs.Clear();
                foreach (var j in old)
                {
                    if (!ReferenceEquals(j, oldJob))
                        queueJobs.Enqueue(j);
                }
            }
        }

        /// <summary>
        /// Уничтожить объект.
        /// </summary>
        public void Dispose()
        {
            DisposeCore();
            GC.SuppressFinalize(this);
        }

        private void DisposeCore()
        {
            lock (syncJobs)
            {
                if (disposed)
                    return;

                // Завершаем процесс главного потока начав выполнение метода синхронизации
                stopThreadEvent.Set();

                var abortSend = false;
                lock (syncEmail)
                {
                    if (email != null && !sendCompletedEvent.WaitOne(0, false))
                    {
                        smtpClient.SendAsyncCancel();
                        abortSend = true;
                    }
                }

                // Waits up to 500 ms for the canceled send to report, then up to 500 ms more for
                // the thread to exit.
                if (abortSend)
                    sendCompletedEvent.WaitOne(WaitStopTimeout, false);

                // The events are closed only if the thread exited in time. Otherwise they stay
                // open, since the thread or the client's handler could still touch them.
                if (thread.Join(WaitStopTimeout))
                {
                    stopThreadEvent.Close();
                    sendCompletedEvent.Close();
                    newOrCheckJobEvent.Close();
                }

                disposed = true;
            }
        }

        private void ThreadBody()
        {
            var handles = new[] { stopThreadEvent, sendCompletedEvent, newOrCheckJobEvent };
            while (true)
            {
                // WaitAny returns the lowest signaled index, so once stopThreadEvent is set the
                // loop exits even if a completion or new job is also pending.
                var wait = WaitHandle.WaitAny(handles);
                if (wait == -1)
                    continue;

                if (wait == 1)
                {
                    SendCompleted();
                    continue;
                }

                if (wait == 0)
                    break;

                CheckSendJobs();
            }
        }

        private void SendCompleted()
        {
            lock (syncEmail)
            {
                WaitCallback callback = s =>
                    {
                        var r = (EmailJobResult) s;
                        if (r.EmailJob.Completed != null)
                            r.EmailJob.Completed(r);
                    };

                // The result object is built before the fields below are cleared, so the callback
                // gets the finished job. An exception thrown while starting takes precedence over
                // the event arguments.
                ThreadPool.QueueUserWorkItem(callback,
                                             sendMessageException == null
                                                 ? new EmailJobResult(email, completedEventArgs)
                                                 : new EmailJobResult(email, sendMessageException));

                email = null;
                smtpClient = null;
                sendMessageException = null;
                completedEventArgs = null;
                sendCompletedEvent.Reset();
            }
            // Re-signals so a job queued during the send starts without waiting for another
            // AddJobs call. This is skipped while stopping.
            if (!stopThreadEvent.WaitOne(0, false))
                newOrCheckJobEvent.Set();
        }

        private void CheckSendJobs()
        {
            lock (syncJobs)
            {
                lock (syncEmail)
                {
                    // Only one send is in flight at a time. While email is set, the event is
                    // simply reset, and queued jobs wait for SendCompleted to signal again.
                    if (email == null && queueJobs.Count != 0)
                    {
                        email = queueJobs.Dequeue();
                        smtpClient = new SmtpClient(email.SmtpServer, email.SmtpPort);

                        // A null or empty key, or one that fails to decrypt, yields an empty
                        // password and takes the default-credentials branch.
                        var password = email.SmtpKey == null || email.SmtpKey.Length == 0
                                           ? string.Empty
                                           : SafeDecryptString(email.SmtpKey);

                        if (String.IsNullOrEmpty(password))
                        {
                            // учетные данные Windows; Mono их не поддерживает - там письмо уходит без проверки подлинности
                            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                                smtpClient.UseDefaultCredentials = true;
                        }
                        else
                        {
                            smtpClient.UseDefaultCredentials = false;
                            // The sender address doubles as the SMTP user name.
                            smtpClient.Credentials = new NetworkCredential(email.From, password);
                        }

                        smtpClient.EnableSsl = email.IsSslEnabled;
                        try
                        {
                            var message = CreateMessage();
                            // The handler only stores the arguments and signals, leaving the
                            // reporting to the manager thread.
                            smtpClient.SendCompleted += (s, e) =>
                                {
                                    completedEventArgs = e;
                                    sendCompletedEvent.Set();
                                };

                            smtpClient.SendAsync(message, null);
                        }
                        catch (Exception exc)
                        {
                            // A failure while building the message or starting the send is
                            // reported through the same completion path as an asynchronous result.
                            sendMessageException = exc;
                            sendCompletedEvent.Set();
                        }
                    }
                }

                // The reset happens under syncJobs, which AddJobs also needs, so a signal from a
                // job added afterwards is set again rather than lost.
                newOrCheckJobEvent.Reset();
            }
        }

        private static string SafeDecryptString(CryptData value)
        {
            try
            {
                return CryptUtils.DecryptString(value);
            }
            catch
            {
                return string.Empty;                
            }
        }

        private MailMessage CreateMessage()
        {
            // Entries are split on ';'. The first becomes the To address untrimmed, and the rest
            // are trimmed and added to CC. A blank entry, such as the one after a trailing ';', is
            // skipped.
            var addressList = email.To.Split(';');
            if (addressList.Length == 0)
                throw new InvalidOperationException("Адрес электронной почты не определен.");

            var mailMessage = new MailMessage(email.From, addressList[0], email.Subject, email.Body);
            for (var i = 1; i < addressList.Length; i++)
            {
                var to = addressList[i].Trim();
                if (!String.IsNullOrEmpty(to))
                    mailMessage.CC.Add(new MailAddress(to));
            }

            return mailMessage;
        }
    }
}
