#pragma warning disable 1591

namespace GaldaTix.NorsaLio.EedcSms {
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    // Клиент веб-сервиса ЕЭДЦ (SMS_Server): только методы, которые вызывает NorsaLio.
    // WSDL поставщика нет в репозитории: пространство имен и SOAPAction - по умолчанию ASMX (http://tempuri.org/).
    // Адрес сервиса задает вызывающий (Url из LordaDorInfo.WebServiceUrl).
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="SMS_ServerSoap", Namespace="http://tempuri.org/")]
    public partial class SMS_Server : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CheckLoginPassword", RequestNamespace="http://tempuri.org/", ResponseNamespace="http://tempuri.org/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string CheckLoginPassword(string connectionString) {
            object[] results = this.Invoke("CheckLoginPassword", new object[] {
                        connectionString});
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConnectionStringBuilder", RequestNamespace="http://tempuri.org/", ResponseNamespace="http://tempuri.org/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string ConnectionStringBuilder(string server, string database, string login, string password) {
            object[] results = this.Invoke("ConnectionStringBuilder", new object[] {
                        server,
                        database,
                        login,
                        password});
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/QueryExec_1S", RequestNamespace="http://tempuri.org/", ResponseNamespace="http://tempuri.org/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int QueryExec_1S(string connectionString, string query) {
            object[] results = this.Invoke("QueryExec_1S", new object[] {
                        connectionString,
                        query});
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/QueryOpen_1S", RequestNamespace="http://tempuri.org/", ResponseNamespace="http://tempuri.org/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataTable QueryOpen_1S(string connectionString, string query) {
            object[] results = this.Invoke("QueryOpen_1S", new object[] {
                        connectionString,
                        query});
            return ((System.Data.DataTable)(results[0]));
        }
    }
    

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void CheckLoginPasswordCompletedEventHandler(object sender, CheckLoginPasswordCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void ConnectionStringBuilderCompletedEventHandler(object sender, ConnectionStringBuilderCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void CreateHelpRequestCompletedEventHandler(object sender, CreateHelpRequestCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void CreateHelpRequestStringReturnCompletedEventHandler(object sender, CreateHelpRequestStringReturnCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void CreateInternalEventFromSmsCompletedEventHandler(object sender, CreateInternalEventFromSmsCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void Export1cTestCompletedEventHandler(object sender, Export1cTestCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetARMFileCompletedEventHandler(object sender, GetARMFileCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetARMStarterFileCompletedEventHandler(object sender, GetARMStarterFileCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetARMStarterFilesHashCompletedEventHandler(object sender, GetARMStarterFilesHashCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetArmFilesHashCompletedEventHandler(object sender, GetArmFilesHashCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetIndicatorValuesForSalepointCompletedEventHandler(object sender, GetIndicatorValuesForSalepointCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetInternalEventNotificationsForSendingCompletedEventHandler(object sender, GetInternalEventNotificationsForSendingCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetMobTradeFileCompletedEventHandler(object sender, GetMobTradeFileCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetMobTradeFilesHashCompletedEventHandler(object sender, GetMobTradeFilesHashCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetMobTradeStarterFileCompletedEventHandler(object sender, GetMobTradeStarterFileCompletedEventArgs e);

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public delegate void GetMobTradeStarterFilesHashCompletedEventHandler(object sender, GetMobTradeStarterFilesHashCompletedEventArgs e);

    // Асинхронных методов у клиента нет (их никто не вызывает): аргументы событий без результата.
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class CheckLoginPasswordCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal CheckLoginPasswordCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class ConnectionStringBuilderCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal ConnectionStringBuilderCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class CreateHelpRequestCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal CreateHelpRequestCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class CreateHelpRequestStringReturnCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal CreateHelpRequestStringReturnCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class CreateInternalEventFromSmsCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal CreateInternalEventFromSmsCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class Export1cTestCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal Export1cTestCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetARMFileCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetARMFileCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetARMStarterFileCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetARMStarterFileCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetARMStarterFilesHashCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetARMStarterFilesHashCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetArmFilesHashCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetArmFilesHashCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetIndicatorValuesForSalepointCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetIndicatorValuesForSalepointCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetInternalEventNotificationsForSendingCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetInternalEventNotificationsForSendingCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetMobTradeFileCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetMobTradeFileCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetMobTradeFilesHashCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetMobTradeFilesHashCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetMobTradeStarterFileCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetMobTradeStarterFileCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")]
    public partial class GetMobTradeStarterFilesHashCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        internal GetMobTradeStarterFilesHashCompletedEventArgs(System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { }
    }
}

#pragma warning restore 1591
