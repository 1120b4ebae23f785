/*
 * Settings for the service are kept in an XML file under the common application data folder,
 * inside a subfolder built from the assembly's company and product attributes. Instance reads that
 * file once, and if the file is missing or cannot be read it creates defaults and writes them back
 * at once. Save keeps the previous file as ".old" before writing the current instance.
 * ExportRetryInterval is stored in the XML as whole seconds through SerExportRetryInterval.
 */
using System;
using System.IO;
using System.Reflection;
using System.Xml.Serialization;

namespace GaldaTix.WebMagazinSync
{
	/// <summary>
	/// Класс реалезующий настройки сервиса
	/// </summary>
	public sealed class ServiceConfig
	{
		/// <summary>
		/// Имя файла конфигурации который должен находиться в папки сервиса.
		/// </summary>
		private const string ConfigXmlFileName = "Service.config";

		private static readonly object SyncInstance = new object();
		private static ServiceConfig instance;
		private static XmlSerializer serializer;
		private static string configPath;
		private static string currentPath;

		/// <summary>
		/// XmlSerializer runs this constructor before it sets properties, so these values also fill
		/// elements that are absent from the file; MySqlCommandTimeout becomes 30*60 = 1800.
		/// </summary>
		public ServiceConfig()
		{
			MsSqlCommandTimeout = 360;
			MySqlCommandTimeout = 30*60;
			ExportRetry = 10;
			ExportRetryPerJobExecute = 10;
			ExportRetryInterval = TimeSpan.FromMinutes(1);
		}

		/// <summary>
		/// Экземпляр настроек сервиса
		/// </summary>
		[XmlIgnore]
		public static ServiceConfig Instance
		{
			get
			{
				// Double-checked lock. A deserialization error is only logged and leads on to
				// defaults, and Save then moves the unreadable file aside as ".old".
				if (instance == null)
					lock (SyncInstance)
						if (instance == null)
						{
							try
							{
								if (File.Exists(ConfigPath))
								{
									using (FileStream input = File.OpenRead(ConfigPath))
									{
										instance = (ServiceConfig)Serializer.Deserialize(input);
									}
								}
							}
							catch (Exception ex)
							{
								Utils.ReportException(Service.Log, "ServiceConfig", ex);
							}
							if (instance == null)
							{
								instance = new ServiceConfig();
								Save();
							}
						}
				return instance;
			}
		}

		/// <summary>
		/// Путь к сервиса
		/// </summary>
		[XmlIgnore]
		public static string CurrentPath
		{
			get
			{
				lock (SyncInstance)
				{
					// The directory of the executing assembly is computed once and cached.
					if (string.IsNullOrEmpty(currentPath))
						currentPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
				}
				return currentPath;
			}
		}

		public int MsSqlCommandTimeout { get; set; }
		public int MySqlCommandTimeout { get; set; }

		public int ExportRetry { get; set; }

		public int ExportRetryPerJobExecute { get; set; }

		[XmlIgnore]
		public TimeSpan ExportRetryInterval { get; set; }

		[XmlElement(ElementName = "ExportRetryInterval")]
		public int SerExportRetryInterval
		{
			// Fractional seconds are dropped by the int cast: 90.7 s is written as 90.
			get { return (int)ExportRetryInterval.TotalSeconds; }
			set { ExportRetryInterval = TimeSpan.FromSeconds(value); }
		}

		/// <summary>
		/// Сериализатор
		/// </summary>
		private static XmlSerializer Serializer
		{
			get { return serializer ?? (serializer = new XmlSerializer(typeof(ServiceConfig))); }
		}

		/// <summary>
		/// Путь к XML файлу с настройками.
		/// </summary>
		private static string ConfigPath
		{
			get
			{
				if (string.IsNullOrEmpty(configPath))
				{
					Assembly anAssembly = Assembly.GetExecutingAssembly();
					// Both assembly attributes must be present, or the [0] index throws. The parts
					// are joined in order into
					// CommonApplicationData\Company\Product\Service.config.
					var paths = new[]
					            	{
					            		Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
					            		((AssemblyCompanyAttribute)anAssembly.GetCustomAttributes(typeof(AssemblyCompanyAttribute), false)[0]).
					            			Company,
					            		((AssemblyProductAttribute)anAssembly.GetCustomAttributes(typeof(AssemblyProductAttribute), false)[0]).Product,
					            		ConfigXmlFileName
					            	};
					configPath = string.Empty;
					foreach (string newPath in paths)
						configPath = Path.Combine(configPath, newPath);
				}
				return configPath;
			}
		}

		/// <summary>
		/// Сохраняем настройки сервиса.
		/// </summary>
		public static void Save()
		{
			string oldPath = ConfigPath + ".old";
			if (File.Exists(ConfigPath))
			{
				// File.Delete does not throw for a missing file, so any earlier ".old" copy is
				// simply replaced.
				File.Delete(oldPath);
				File.Move(ConfigPath, oldPath);
			}
			Directory.CreateDirectory(Path.GetDirectoryName(ConfigPath));
			using (FileStream output = File.Create(ConfigPath))
			{
				Serializer.Serialize(output, instance);
			}
		}
	}
}
