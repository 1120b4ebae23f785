using System;
using System.Security;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Security;

namespace GaldaTix.Utils.Market
{
    /// <summary>
    /// Пользователь базы Маркет, от имени которого работают задания обмена.
    /// </summary>
    public sealed class MarketUser
    {
        private MarketUser(string name, SecureString password)
        {
            Name = name;
            Password = password;
        }

        /// <summary>
        /// Имя пользователя (оно же учетная запись Windows).
        /// </summary>
        public string Name { get; private set; }

        /// <summary>
        /// Пароль пользователя.
        /// </summary>
        public SecureString Password { get; private set; }

        /// <summary>
        /// Находит пользователя по коду в таблице [Пользователи] базы <paramref name="baseName"/>;
        /// пароль - расшифрованный <paramref name="userKey"/>.
        /// </summary>
        public static MarketUser FromMarket(string baseName, int userId, CryptData userKey)
        {
            if (string.IsNullOrEmpty(baseName))
                throw new ArgumentNullException("baseName");
            string name;
            using (var connection = DbUtils.CreateServiceConnection(baseName))
            {
                connection.Open();
                name = connection.GetUserNameById(userId);
            }
            if (string.IsNullOrEmpty(name))
                throw new ArgumentException(string.Format("Пользователь с кодом {0} не найден в базе {1}", userId, baseName));
            var password = userKey == null || userKey.IsEmpty ? string.Empty : userKey.DecryptString();
            return new MarketUser(name, SecUtils.StringToSecureString(password));
        }
    }
}
