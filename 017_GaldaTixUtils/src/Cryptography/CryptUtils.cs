using System;
using System.Security.Cryptography;
using System.Text;

namespace GaldaTix.Utils.Cryptography
{
	/// <summary>
	/// Класс для выполнения операций шифровки и дешифровки данных.
	/// </summary>
	/// <remarks>Должен быть потокобезопасным.</remarks>
	public static class CryptUtils
	{
		#region Fields 

		static readonly object SyncUse = new object(); 
		static Rijndael rijndael;
		static Encoding encoding;

		#endregion 

		#region Public Methods 

		/// <summary>
		/// Шифрование строки.
		/// </summary>
		/// <param name="value">Исходная строка.</param>
		/// <returns>Зашифрованые данные.</returns>
		public static CryptData EncryptString(string value) {
			lock (SyncUse) {
				Initialize();
				return Encrypt(encoding.GetBytes(value));
			}
		}

		/// <summary>
		/// Дешифрование строки.
		/// </summary>
		/// <param name="value">Зашифрованные данные.</param>
		/// <returns>Расшифрованная строка.</returns>
		public static string DecryptString(this CryptData value) {
			lock (SyncUse) {
				Initialize();
				return encoding.GetString(Decrypt(value));
			}
		}
		
		/// <summary>
		/// Шифрует буфер с данными пользователя на основе ключа, 
		/// полученного при первом входе пользователя в систему.
		/// Использует алгоритм Rijndael с размером ключа 256 бит.
		/// </summary>
		/// <param name="buffer">Буфер с данными, которые необходимо зашифровать.</param>
		/// <returns>Зашифрованные данные пользователя.</returns>
		public static CryptData Encrypt(byte[] buffer)
		{
			lock (SyncUse) {
				Initialize();
				return EncryptCore(buffer);
			}
		}

		/// <summary>
		/// Расшифровывает буфер на основе ключа, полученного при первом входе пользователя в систему.
		/// Использует алгоритм Rijndael с размером ключа 256 бит.
		/// </summary>
		/// <param name="buffer">Буфер с данными, которые необходимо расшифровать.</param>
		/// <returns>Расшифрованный буфер с данными пользователя.</returns>
		public static byte[] Decrypt(CryptData buffer)
		{
			lock (SyncUse) {
				Initialize();
				return DecryptCore(buffer);
			}
		}
		
		#endregion 

		#region Private Methods 

		/// <summary>
		/// Шифрует буфер с данными.
		/// </summary>
		/// <param name="buffer">Буфер с данными, которые необходимо зашифровать.</param>
		/// <returns>Зашифрованные данные.</returns>
		static CryptData EncryptCore(byte[] buffer)
		{
			using (ICryptoTransform encryptor = rijndael.CreateEncryptor()) {
				return new CryptData(encryptor.TransformFinalBlock(buffer, 0, buffer.Length));
			}
		}

		/// <summary>
		/// Дешифровывает данные пользователя.
		/// </summary>
		/// <param name="data">Данные для дешифровки.</param>
		/// <returns>Расшифрованные данные.</returns>
		static byte[] DecryptCore(CryptData data)
		{
			using (ICryptoTransform decryptor = rijndael.CreateDecryptor()) {
				return decryptor.TransformFinalBlock(data.Buffer, 0, data.Length);
			}
		}

		/// <summary>
		/// Инициализирует криптографический блок.
		/// </summary>
		static void Initialize()
		{
			if (rijndael != null) {
				return;
			}

			rijndael = Rijndael.Create();
			rijndael.Key = GetAssemblyKey(rijndael.KeySize / 8);
			rijndael.IV = GetAssemblyKey(rijndael.BlockSize / 8);
			encoding = Encoding.Unicode;
		}

		/// <summary>
		/// Получает ключ для шифровки и дешифровки пользовательских данных.
		/// </summary>
		/// <param name="keySize">Размер ключа в байтах.</param>
		/// <returns>Ключ для шифровки и дешифровки пользовательских данных.</returns>
		static byte[] GetAssemblyKey(int keySize)
		{
			return CryptHelper.GetSystemKey(keySize);
		}
		
		#endregion 
	}
}
