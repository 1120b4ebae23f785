/*
 * Immutable description of one outgoing letter: the SMTP server, port, sender, key, recipient,
 * subject, body, SSL flag and completion callback, plus the market database name and shop id from
 * ExchangeJob. SmtpExchange builds one per wm_SMTP row, either right after inserting a row or when
 * reloading stored rows. It hands the job to SmtpManager through the IEmailJob interface, and the
 * callback later receives the job back inside its result.
 */
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Net;

namespace GaldaTix.WebMagazinSync
{
    public sealed class EmailJob : ExchangeJob, GaldaTix.Utils.Net.IEmailJob
    {
        private readonly string _smtpServer;
        private readonly int _smtpPort;
        private readonly string _smtpFrom;
        private readonly CryptData _smtpKey;
        private readonly string _to;
        private readonly string _subject;
        private readonly string _body;
        private readonly GaldaTix.Utils.Net.EmailJobCompleted _completed;
        /// <summary>
        /// Key of the wm_SMTP row this letter came from; SmtpExchange deletes that row by this
        /// value once sending succeeds.
        /// </summary>
        private readonly int _idRecord;
        private readonly bool _isSslEnabled;
		
		public EmailJob(string marketBaseName, int idWebMagazin, string smtpServer, int smtpPort, 
			string smtpFrom, GaldaTix.Utils.Cryptography.CryptData smtpKey, string to, string subject, 
			string body, GaldaTix.Utils.Net.EmailJobCompleted completed, int idRecord, bool isSslEnabled)
			: base(marketBaseName, idWebMagazin)
		{
			_smtpServer = smtpServer;
			_smtpPort = smtpPort;
			_smtpFrom = smtpFrom;
			_smtpKey = smtpKey;
			_to = to;
			_subject = subject;
			_body = body;
			_completed = completed;
			_idRecord = idRecord;
			_isSslEnabled = isSslEnabled;
		}

        public string SmtpServer
        {
            get{return _smtpServer;}
        }
        public int SmtpPort
        {
            get{return _smtpPort;}
        }
        public string From
        {
            get { return _smtpFrom; }
        }
		public CryptData SmtpKey
		{
			get {return _smtpKey;}
		}
        public string To
        {
            get { return _to; }
        }
        public string Subject
        {
            get { return _subject; }
        }
        public string Body
        {
            get { return _body; }
        }
		public EmailJobCompleted Completed
		{
			get {return _completed;}
		}
        public bool IsSslEnabled
        {
            get { return _isSslEnabled; }
        }
        public int IdRecord
        {
            get { return _idRecord; }
        }
    }
}
