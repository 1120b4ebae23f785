namespace GaldaTix.PdaExchange.Properties {
    /// <summary>
    ///   Класс ресурса со строгой типизацией для поиска локализованных строк и т.д.
    /// </summary>
    // Этот класс создан автоматически классом StronglyTypedResourceBuilder
    // с помощью такого средства, как ResGen или Visual Studio.
    // Чтобы добавить или удалить член, измените файл .ResX и снова запустите ResGen
    // с параметром /str, или перестройте свой проект VS.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class RS {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal RS() {
        }
        
        /// <summary>
        ///   Возвращает кэшированный экземпляр ResourceManager, использованный этим классом.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("GaldaTix.PdaExchange.Properties.RS", typeof(RS).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Переопределяет свойство CurrentUICulture текущего потока для всех
        ///   обращений к ресурсу с помощью этого класса ресурса со строгой типизацией.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string DeleteDoc {
            get {
                return ResourceManager.GetString("DeleteDoc", resourceCulture);
            }
        }
        
        internal static string DeleteOldDocs {
            get {
                return ResourceManager.GetString("DeleteOldDocs", resourceCulture);
            }
        }
        
        internal static string DeleteOldTovars {
            get {
                return ResourceManager.GetString("DeleteOldTovars", resourceCulture);
            }
        }
        
        internal static string DeleteTovarsDoc {
            get {
                return ResourceManager.GetString("DeleteTovarsDoc", resourceCulture);
            }
        }
        
        internal static string InsertToMbDocs {
            get {
                return ResourceManager.GetString("InsertToMbDocs", resourceCulture);
            }
        }
        
        internal static string InsertToMbTovars {
            get {
                return ResourceManager.GetString("InsertToMbTovars", resourceCulture);
            }
        }
        
        internal static string LockUnlockMySqlDb {
            get {
                return ResourceManager.GetString("LockUnlockMySqlDb", resourceCulture);
            }
        }
        
        internal static string PrepareMbTable {
            get {
                return ResourceManager.GetString("PrepareMbTable", resourceCulture);
            }
        }
        
        internal static string SelectAgents {
            get {
                return ResourceManager.GetString("SelectAgents", resourceCulture);
            }
        }
        
        internal static string SelectDocuments {
            get {
                return ResourceManager.GetString("SelectDocuments", resourceCulture);
            }
        }
        
        internal static string SelectExportParams {
            get {
                return ResourceManager.GetString("SelectExportParams", resourceCulture);
            }
        }
        
        internal static string SelectFullExportTables {
            get {
                return ResourceManager.GetString("SelectFullExportTables", resourceCulture);
            }
        }
        
        internal static string SelectRestExportTables {
            get {
                return ResourceManager.GetString("SelectRestExportTables", resourceCulture);
            }
        }
        
        internal static string SelectTovarForDoc {
            get {
                return ResourceManager.GetString("SelectTovarForDoc", resourceCulture);
            }
        }
        
        internal static string SetDocError {
            get {
                return ResourceManager.GetString("SetDocError", resourceCulture);
            }
        }
        
        internal static string SetDocWorkState {
            get {
                return ResourceManager.GetString("SetDocWorkState", resourceCulture);
            }
        }
        
        internal static string UpdateExportDate {
            get {
                return ResourceManager.GetString("UpdateExportDate", resourceCulture);
            }
        }
        
        internal static string UpdateExportDateNoParam {
            get {
                return ResourceManager.GetString("UpdateExportDateNoParam", resourceCulture);
            }
        }
    }
}
