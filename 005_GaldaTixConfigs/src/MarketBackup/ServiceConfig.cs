/*
 * Loads a single shared settings object from an XML file at CommonApplicationData/<assembly
 * company>/MarketBackup/Service.config. Instance deserializes it on first access under a lock. If
 * the file is missing or cannot be read, a default object is created and saved, and any read error
 * is rethrown afterwards. Save moves the existing file to a ".old" backup before writing the
 * current instance. The resolved paths and the serializer are cached in static fields after first
 * use.
 */
using System;
using System.IO;
using System.Reflection;
using System.Xml.Serialization;

namespace GaldaTix.Configs.MarketBackup {
   public sealed class ServiceConfig {
      private const string ConfigXmlFileName = "Service.config";
      /// <summary>
      /// Guards creation of the instance and the lazy setting of currentPath.
      /// </summary>
      private static readonly object SyncInstance = new Object();
      private static ServiceConfig instance;
      private static XmlSerializer serializer;
      private static string configPath;
      public const string ProductName = "MarketBackup";
      private static string currentPath;

      #region Инициализация

      private ServiceConfig() {
      }
      #endregion

      [XmlIgnore]
      public static ServiceConfig Instance {
         // Double-checked locking: the lock is taken only while no instance exists yet.
         get {
            if (instance != null) {
               return instance;
            }

            lock (SyncInstance) {
               if (instance != null) {
                  return instance;
               }

               Exception ex = null;
               try {
                  // A missing file leaves instance null, so the finally block creates and saves
                  // defaults.
                  if (File.Exists(ConfigPath)) {
                     using (var stream = File.OpenRead(ConfigPath)) {
                        instance = (ServiceConfig)Serializer.Deserialize(stream);
                     }
                  }
               } catch (Exception exception) {
                  instance = null;
                  ex = exception;
               } finally {
                  // Defaults are saved before a read error is rethrown. Save moves the unreadable
                  // file to ".old", and the next access returns the default instance because
                  // instance is no longer null.
                  if (instance == null) {
                     instance = new ServiceConfig();
                     Save();
                  }
               }

               if (ex != null) {
                  throw ex;
               }

               return instance;
            }
         }
      }
      [XmlIgnore]
      public static string CurrentPath {
         get {
            lock (SyncInstance) {
               if (string.IsNullOrEmpty(currentPath)) {
                  // Directory that holds the executing assembly's file.
                  currentPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
               }
            }

            return currentPath;
         }
      }

      #region Вспомогательные

      private static XmlSerializer Serializer {
         // Built on first use; creating an XmlSerializer for a type is costly, so one is reused.
         get { return serializer ?? (serializer = new XmlSerializer(typeof(ServiceConfig))); }
      }
      [XmlIgnore]
      public static string ConfigPath {
         get {
            if (!string.IsNullOrEmpty(configPath)) {
               return configPath;
            }


            var asm = Assembly.GetExecutingAssembly();
            // The company segment comes from the first AssemblyCompanyAttribute on the executing
            // assembly.
            var paths = new[] {
               Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
               ((AssemblyCompanyAttribute)asm.GetCustomAttributes(typeof(AssemblyCompanyAttribute), false)[0]).Company,
               ProductName,
               ConfigXmlFileName
            };

            // Path.Combine with an empty first part returns the second, so the loop builds the
            // path from the parts in order.
            configPath = string.Empty;
            foreach (string path in paths) {
               configPath = Path.Combine(configPath, path);
            }

            return configPath;
         }
      }
      public static void Save() {
         // Writes the static instance; Instance calls this while it holds SyncInstance.
         var bakConfigPath = ConfigPath + ".old";

         if (File.Exists(ConfigPath)) {
            // File.Move fails if the target exists, so any old backup is deleted first; deleting a
            // missing file does not throw.
            File.Delete(bakConfigPath);
            File.Move(ConfigPath, bakConfigPath);
         }

         // Creates the whole folder chain on the first save.
         Directory.CreateDirectory(Path.GetDirectoryName(ConfigPath));
         using (var stream = File.Create(ConfigPath)) {
            Serializer.Serialize(stream, instance);
         }
      }
      #endregion
   }
}
