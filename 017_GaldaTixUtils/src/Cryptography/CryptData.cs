using System;

namespace GaldaTix.Utils.Cryptography
{
	/// <summary>
	/// Хранилище зашифрованных данных пользователя.
	/// </summary>
	public sealed class CryptData 
	{
		#region Fields 

		/// <summary>
		/// Пустые зашифрованные данные пользователя.
		/// </summary>
		public static readonly CryptData Empty;

		/// <summary>
		/// Буфер с данными пользователя.
		/// </summary>
		readonly byte[] buffer;

		/// <summary>
		/// Кешированное значение хеш-кода.
		/// </summary>
		int cachedHashCode;

		/// <summary>
		/// Признак того, что хеш-код посчитан.
		/// </summary>
		bool isHashCodeCalculated;

		#endregion 

		#region Constructors 

		/// <summary>
		/// Создает новое хранилище данных пользователя.
		/// </summary>
		/// <param name="data">Буфер с данными пользователя.</param>
		/// <exception cref="System.ArgumentNullException"><paramref name="data"/> равно <see langword="null"/>.</exception>
		public CryptData(byte[] data) {
			if (data == null) {
				throw new ArgumentNullException("data");
			}
			buffer = data;
		}

		#endregion 

		#region Public Properties 

		/// <summary>
		/// Возвращает значение, определяющее, пусты ли данные пользователя.
		/// </summary>
		public bool IsEmpty {
			get {
				return buffer.Length == 0 || buffer.Length == 1 && buffer[0] == 0;
			}
		}

		#endregion 

		#region Internal Properties 

		/// <summary>
		/// Возвращает ссылку на буфер с данными пользователя.
		/// </summary>
		internal byte[] Buffer {
			get {
				return buffer;
			}
		}

		/// <summary>
		/// Возвращает длину буфера с данными.
		/// </summary>
		internal int Length {
			get {
				return buffer.Length;
			}
		}

		#endregion 

		#region Public Methods 

		/// <summary>
		/// Возвращает копию буфера с данными пользователя.
		/// </summary>
		/// <returns>Копия буфера с данными пользователя.</returns>
		public byte[] ToByteArray()
		{
			byte[] copy = new byte[buffer.Length];
			Array.Copy(buffer, copy, buffer.Length);
			return copy;
		}

		/// <summary>
		/// Возвращает значение, оопределяющее, равны ли значения двух указаных объектов.
		/// </summary>
		/// <param name="left">Левый объект сравнения.</param>
		/// <param name="right">Правый объект сравнения.</param>
		/// <returns>true, если значения двух объектов равны; в противном случае — false.</returns>
		public static bool operator ==(CryptData left, CryptData right) {
			if ((object)left == null) {
				return (object)right == null;
			}
			return left.Equals(right);
		}

		/// <summary>
		/// Возвращает значение, оопределяющее, не равны ли значения двух указаных объектов.
		/// </summary>
		/// <param name="left">Левый объект сравнения.</param>
		/// <param name="right">Правый объект сравнения.</param>
		/// <returns>false, если значения двух объектов равны; в противном случае — true.</returns>
		public static bool operator !=(CryptData left, CryptData right) {
			return !(left == right);
		}

		/// <summary>
		/// Переопределение <see cref="Object.Equals(Object)"/>.
		/// </summary>
		/// <param name="obj">Объект для сравнения.</param>
		/// <returns><value>true</value>, если указанный объект равен текущему объекту; в противном случае – <value>false</value>.</returns>
		public override bool Equals(object obj) {
			if (obj == null || GetType() != obj.GetType()) {
				return false;
			}

			CryptData right = (CryptData)obj;
			if (buffer.Length != right.buffer.Length) {
				return false;
			}

			if (isHashCodeCalculated && right.isHashCodeCalculated && GetHashCode() != right.GetHashCode()) {
				return false;
			}

			for (int i = 0; i < buffer.Length; i++) {
				if (buffer[i] != right.buffer[i]) {
					return false;
				}
			}

			return true;
		}

		/// <summary>
		/// Переопределение <see cref="Object.GetHashCode()"/>
		/// </summary>
		/// <returns>Хеш-код.</returns>
		public override int GetHashCode() {
			lock (this) {
				if (isHashCodeCalculated == false) {
					isHashCodeCalculated = true;
					cachedHashCode = 0;

					for (int i = 0; i < buffer.Length; i++) {
						cachedHashCode += buffer[i];
					}
				}
				return cachedHashCode;
			}
		}

		#endregion 

		#region Static Constructor 

		/// <summary>
		/// Cтатический конструктор
		/// </summary>
		static CryptData()
		{
			Empty = new CryptData(new byte[1]);
		}

		#endregion 
	}
}
