using System;
using System.Security.Cryptography;
using System.Text;

namespace GaldaTix.Utils.Cryptography
{
	/// <summary>
	/// Ключ системы для шифрования паролей, хранимых в базе.
	/// </summary>
	internal static class CryptHelper
	{
		// исходная строка ключа
		const string KeySeed = "GaldaTix.Utils.Cryptography.SystemKey";

		/// <summary>
		/// Возвращает ключ заданной длины: всегда один и тот же для одной длины.
		/// Байты ключа - подряд идущие SHA-256 от строки ключа, длины и номера блока.
		/// </summary>
		/// <param name="byteCount">Размер ключа в байтах.</param>
		public static byte[] GetSystemKey(int byteCount)
		{
			if (byteCount <= 0) {
				throw new ArgumentOutOfRangeException("byteCount");
			}
			var result = new byte[byteCount];
			using (var sha = SHA256.Create()) {
				for (int offset = 0, block = 0; offset < byteCount; block++) {
					var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(string.Format("{0}:{1}:{2}", KeySeed, byteCount, block)));
					var count = Math.Min(hash.Length, byteCount - offset);
					Buffer.BlockCopy(hash, 0, result, offset, count);
					offset += count;
				}
			}
			return result;
		}
	}
}
