/*
 * Holds the service host settings as a lazily loaded singleton that is read from, and written back
 * to, an XML file under the common application data folder. Instance deserializes the file on
 * first use and falls back to a default object when the file is absent or unreadable. Save writes
 * the current singleton after keeping the previous file as a backup. Per-service settings live in
 * a dictionary keyed by ServiceKey, which XmlSerializer reaches through the SerService array
 * property because the dictionary itself is excluded from XML.
 */
#region Using directives
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml.Serialization;
#endregion

namespace GaldaTix.MarketService.Services
{
    public sealed class Config
    {
        #region Public instance constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="Config"/> class.
        /// </summary>
        public Config() 
        {
            // XmlSerializer also runs this constructor before filling properties, so any setting
            // missing from the file keeps these defaults.
            MaxFailureCount = 10;
            AutoInstallNew = true;
            AutoStartNew = true;
        }
        #endregion
        
        #region Static singleton support members
        /// <summary>
        /// Gets the singleton instance to this class.
        /// </summary>
        /// <value>The instance.</value>
        [XmlIgnore]
        public static Config Instance
        {
            get
            {
                // Double-checked locking: the outer test skips the lock once loaded, and the inner
                // one stops two threads that both saw null from loading twice.
                if (instance == null)
                {
                    lock (SyncInstance)
                    {
                        if (instance == null)
                        {
                            try
                            {
                                if (File.Exists(ConfigPath))
                                {
                                    using (FileStream file = File.OpenRead(ConfigPath))
                                    {
                                        // A file holding two services with the same key makes the
                                        // SerService setter throw during deserialization; that
                                        // lands in the catch below, and the whole file is replaced
                                        // by defaults.
                                        instance = (Config)Serializer.Deserialize(file);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                Startup.DomainManagerServer.Log.ReportException("Возникло исключение при чтении настроек, будут использованы настройки по умолчанию", ex);
                            }
                            // Reached with null when the file does not exist or reading failed, so
                            // a Config is always returned.
                            if (instance == null)
                                instance = new Config();
                        }
                    }
                }
                return instance;
            }
        }
        private static readonly object SyncInstance = new object();
        static Config instance;
        #endregion

        #region Private path members
        private const string ConfigXmlFileName = "services.config";

        [XmlIgnore]
        public static string CurrentPath
        {
            get
            {
                lock (SyncInstance)
                {
                    // Resolved once to the folder of the executing assembly and cached; the lock
                    // keeps concurrent first calls from racing on the field.
                    if (string.IsNullOrEmpty(currentPath))
                        currentPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                }
                return currentPath;
            }
        }

        static string configPath;
        static string currentPath;

        static string ConfigPath
        {
            get
            {
                if (string.IsNullOrEmpty(configPath))
                {
                    Assembly ass = Assembly.GetExecutingAssembly();
                    // The path is built from the common application data folder, then the assembly
                    // company, then the product name, then services.config. Both attributes are
                    // read from the executing assembly.
                    string[] pathItems = new string[] 
                    {
                            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                            ((AssemblyCompanyAttribute)ass.GetCustomAttributes(typeof(AssemblyCompanyAttribute), false)[0]).Company,
                            ((AssemblyProductAttribute)ass.GetCustomAttributes(typeof(AssemblyProductAttribute), false)[0]).Product,
                            ConfigXmlFileName
                    };
                    // Path.Combine is folded from an empty start so each segment is appended with
                    // separators in order; the result is cached for later calls.
                    configPath = string.Empty;
                    foreach (string item in pathItems)
                        configPath = Path.Combine(configPath, item);
                }
                return configPath;
            }
        }
        #endregion

        #region Public instance properties
        public int MaxFailureCount { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether [auto install new].
        /// </summary>
        /// <value><c>true</c> if [auto install new]; otherwise, <c>false</c>.</value>
        public bool AutoInstallNew { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether [auto start new].
        /// </summary>
        /// <value><c>true</c> if [auto start new]; otherwise, <c>false</c>.</value>
        public bool AutoStartNew { get; set; }
        #endregion

        #region Serialization (also include static)
        /// <summary>
        /// Gets the service settings by service key.
        /// </summary>
        /// <value>The service settings.</value>
        [XmlIgnore]
        public Dictionary<string, ServiceConfig> Services { get { return services; } }
        /// <summary>
        /// Gets or sets the Service list.
        /// </summary>
        /// <value>The Service list.</value>
        [XmlArray(ElementName = "Services"), XmlArrayItem(ElementName = "Service")]
        public ServiceConfig[] SerService
        {
            get
            {
                // Copies the dictionary values into a new array for the serializer; the order
                // follows the dictionary enumeration.
                ServiceConfig[] values = new ServiceConfig[Services.Count];
                int i = 0;
                foreach (KeyValuePair<string, ServiceConfig> pair in Services)
                {
                    values[i] = pair.Value;
                    ++i;
                }
                return values;
            }
            set
            {
                // Replaces all entries, keying each by its ServiceKey (file name without
                // extension, a colon, then the type name).
                this.Services.Clear();
                foreach (ServiceConfig Service in value)
                    this.Services.Add(Service.ServiceKey, Service);
            }
        }
        private static XmlSerializer Serializer
        {
            get { return serializer ?? (serializer = new XmlSerializer(typeof(Config))); }
        }
        static XmlSerializer serializer;

        public static void Save()
        {
            // The previous file is moved to a .old copy, replacing any older backup, before a
            // fresh file is created. The folder is created first in case it does not exist yet.
            string oldFileName = ConfigPath + ".old";
            if (File.Exists(ConfigPath))
            {
                File.Delete(oldFileName);
                File.Move(ConfigPath, oldFileName);
            }
            Directory.CreateDirectory(Path.GetDirectoryName(ConfigPath));
            using (FileStream file = File.Create(ConfigPath))
            {
                // Writes the static singleton rather than any other Config object, so changes must
                // be made through Instance before Save.
                Serializer.Serialize(file, instance);
            }
        }
        #endregion

        #region Services
        private readonly Dictionary<string, ServiceConfig> services = new Dictionary<string, ServiceConfig>();
        #endregion
    }
}
