using System.Collections.Generic;
using System.Net;
using GaldaTix.Utils.Cryptography;

namespace GaldaTix.Utils.Net
{
    /// <summary>
    /// Вызывается по завершении отправки письма.
    /// </summary>
    public delegate void EmailJobCompleted(EmailJobResult result);

    /// <summary>
    /// Вызывается по завершении задания FTP.
    /// </summary>
    public delegate void FtpJobCompleted(FtpJobResult result);

    /// <summary>
    /// Вызывается при получении ответа на запрос очереди <see cref="WebRequestQueue"/>.
    /// </summary>
    public delegate void ResponseRecievedCallback(HttpWebResponse response, Dictionary<string, object> variables);

    /// <summary>
    /// Письмо для отправки через <see cref="SmtpManager"/>.
    /// </summary>
    public interface IEmailJob
    {
        string SmtpServer { get; }

        int SmtpPort { get; }

        /// <summary>
        /// Зашифрованный пароль SMTP.
        /// </summary>
        CryptData SmtpKey { get; }

        /// <summary>
        /// Адрес отправителя (он же логин SMTP).
        /// </summary>
        string From { get; }

        /// <summary>
        /// Адреса получателей через ';': первый - получатель, остальные - копии.
        /// </summary>
        string To { get; }

        string Subject { get; }

        string Body { get; }

        bool IsSslEnabled { get; }

        EmailJobCompleted Completed { get; }
    }

    /// <summary>
    /// HTTP-метод запроса: имя члена передается как метод запроса.
    /// </summary>
    public enum RequestMethod
    {
        POST,
        GET
    }

    /// <summary>
    /// Тип общего ресурса (младшие биты shi502_type).
    /// </summary>
    public enum NetShareType
    {
        Disk = 0,
        PrintQueue = 1,
        Device = 2,
        IPC = 3
    }
}
