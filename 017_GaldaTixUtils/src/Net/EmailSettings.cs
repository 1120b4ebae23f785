/*
 * Bundles the recipient, sender and SMTP connection values for sending mail, and gives them an
 * order so settings can be sorted or compared.
 */
using System;
using System.Net.Mail;
using GaldaTix.Utils.Cryptography;

namespace GaldaTix.Utils.Net
{
    public class EmailSettings : IComparable<EmailSettings>
    {
        /// <summary>
        /// Both addresses are set to the same fixed address. The server and login are empty, the
        /// port is 25, the password is CryptData.Empty, and SSL is off.
        /// </summary>
        public static EmailSettings EmptySettings()
        {
            var emailAddress = new MailAddress(@"example@mail.com");
            return new EmailSettings(
                emailAddress,
                emailAddress,
                "",
                25,
                "",
                CryptData.Empty,
                false
                );
        }

        public EmailSettings(
            MailAddress emailAddress,
            MailAddress emailSenderAddress,
            string smtpServer,
            int smtpPort,
            string smtpLogin,
            CryptData smtpPassword,
            bool smtpIsSslEnabled
            )
        {
            EmailAddress = emailAddress;
            EmailSenderAddress = emailSenderAddress;
            SmtpServer = smtpServer;
            SmtpPort = smtpPort;
            SmtpLogin = smtpLogin;
            SmtpPassword = smtpPassword;
            SmtpIsSslEnabled = smtpIsSslEnabled;
        }

        public MailAddress EmailAddress;
        public MailAddress EmailSenderAddress;
        public string SmtpServer;
        public int SmtpPort;
        public string SmtpLogin;
        public CryptData SmtpPassword;
        public bool SmtpIsSslEnabled;

        public override string ToString()
        {
            return string.Format("To {0} from {1}", EmailAddress, EmailSenderAddress);
        }

        /// <summary>
        /// Compares field by field and returns at the first difference: recipient address, sender
        /// address, server, port, login, then the SSL flag. When all of those tie, passwords equal
        /// under == give 0 and any other pair gives 1. A null other sorts this instance after it.
        /// Example: equal addresses but ports 25 and 587 give a negative result.
        /// </summary>
        public int CompareTo(EmailSettings other)
        {
            if (other == null)
            {
                return 1;
            }

            var res = EmailAddress.Address.CompareTo(other.EmailAddress.Address);
            if (res != 0)
            {
                return res;
            }

            res = EmailSenderAddress.Address.CompareTo(other.EmailSenderAddress.Address);
            if (res != 0)
            {
                return res;
            }

            res = SmtpServer.CompareTo(other.SmtpServer);
            if (res != 0)
            {
                return res;
            }

            res = SmtpPort.CompareTo(other.SmtpPort);
            if (res != 0)
            {
                return res;
            }

            res = SmtpLogin.CompareTo(other.SmtpLogin);
            if (res != 0)
            {
                return res;
            }

            res = SmtpIsSslEnabled.CompareTo(other.SmtpIsSslEnabled);
            return res != 0 ? res : SmtpPassword == other.SmtpPassword ? 0 : 1;
        }
    }
}
