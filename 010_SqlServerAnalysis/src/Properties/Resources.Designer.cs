namespace SqlServerAnalysis.Properties
{
	using System.Drawing;
	using System.Globalization;
	using System.Resources;

	// Картинки кнопок и тексты запросов к протоколу загрузки сервера.
	internal static class Resources
	{
		private static ResourceManager resourceManager;

		internal static ResourceManager ResourceManager
		{
			get
			{
				return resourceManager ?? (resourceManager =
					new ResourceManager("SqlServerAnalysis.Properties.Resources", typeof(Resources).Assembly));
			}
		}

		internal static CultureInfo Culture { get; set; }

		internal static Bitmap PlayHS { get { return (Bitmap)ResourceManager.GetObject("PlayHS", Culture); } }
		internal static Bitmap StopHS { get { return (Bitmap)ResourceManager.GetObject("StopHS", Culture); } }

		/// <summary>
		/// Число процедур протоколирования и рейтингов в базе (все шесть - анализ поддерживается).
		/// </summary>
		internal static string SelectSpCount { get { return ResourceManager.GetString("SelectSpCount", Culture); } }

		/// <summary>
		/// Строки протокола загрузки сервера для сохранения в файл.
		/// </summary>
		internal static string SelectProtocolRows { get { return ResourceManager.GetString("SelectProtocolRows", Culture); } }

		/// <summary>
		/// Строка протокола загрузки сервера из файла (@time, @user, @comp, @startTime, @endTime, @cpu, @timeExecuteMs, @operation, @text, @app).
		/// </summary>
		internal static string InsertProtocolRow { get { return ResourceManager.GetString("InsertProtocolRow", Culture); } }
	}
}
