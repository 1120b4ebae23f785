#region Using directives
using System;
using System.IO;
using System.Xml.Serialization;
using GaldaTix.MarketService.Remoting;
#endregion

namespace GaldaTix.MarketService.Services
{
	/// <summary>
	/// Properties Service
	/// </summary>
	public class ServiceConfig
	{
        #region Public instance constructor
        /// <summary>
		/// Declare properties service
		/// </summary>
		public ServiceConfig()
		{
			StartType =  ServiceStartType.Automatic;
			FirstFailureAction = ServiceFailureAction.Nothing;
			SecondFailureAction = ServiceFailureAction.Nothing;
			NextFailureAction = ServiceFailureAction.Nothing;
			ResetFailureCounterDelay = 0;
			RestartDelay = 1;
			FailureDay = DateTime.MinValue;
			FailureCounter = 0;
		}
		/// <summary>
		/// Declare properties service for the given DLL path and type name.
		/// </summary>
		public ServiceConfig(string servicePath, string serviceTypeName) : this()
		{
			ServicePath = servicePath;
			ServiceTypeName = serviceTypeName;
        }
        #endregion

        #region Public instance properties

        /// <summary>
        /// Key of the service (DLL file name and type name).
        /// </summary>
        /// <value>The key of the service.</value>
        [XmlIgnore]
        public string ServiceKey { get { return GetServiceKey(ServicePath, ServiceTypeName); } }
        public string ServicePath { get; set; }
        public string ServiceTypeName { get; set; }
		/// <summary>
		/// Status start extension<br/>
		/// auto start, manual start or not start
		/// </summary>
        [CLSCompliant(false)]
		public ServiceStartType StartType { get; set; }
		/// <summary>
		/// First extension failure action<br/>
		/// restart extension or do nothing
		/// </summary>
        [CLSCompliant(false)]
		public ServiceFailureAction FirstFailureAction { get; set; }
		/// <summary>
		/// Second extension failure action<br/>
		/// restart extension do nothing
		/// </summary>
        [CLSCompliant(false)]
		public ServiceFailureAction SecondFailureAction { get; set; }
		/// <summary>
		/// Subsequent failure action<br/>
		/// restart extension or do nothing
		/// </summary>
        [CLSCompliant(false)]
		public ServiceFailureAction NextFailureAction { get; set; }
		/// <summary>
		/// Delay after which the failure counter is reset
		/// </summary>
		public int ResetFailureCounterDelay { get; set; }
		/// <summary>
		/// Delay before the service is restarted
		/// </summary>
		public int RestartDelay { get; set; }
		/// <summary>
		/// Number failure in day
		/// </summary>
		public int FailureCounter { get; set; }
		/// <summary>
		/// Last day extension damage
		/// </summary>
		public DateTime FailureDay { get; set; }
		/// <summary>
		/// Когда произошло последнее обращение.
		/// </summary>
		public DateTime LastUse { get; set; }

        [XmlIgnore]
        public bool CanDebugBreak
        {
            get { return HideCanDebugBreak; }
        }

        [XmlIgnore]
        public bool IsAdvancedLogging
        {
            get
            {
                return HideIsAdvancedLogging;
            }
        }

        [XmlElement(ElementName="CanDebugBreak")]
        public bool HideCanDebugBreak { get; set; }

        [XmlElement(ElementName = "IsAdvancedLogging")]
        public bool HideIsAdvancedLogging { get; set; }
        #endregion

        #region Public static members
        public static string GetServiceKey(string dllPath, string typeName)
        {
            System.Text.StringBuilder serviceKeyBuilder = new System.Text.StringBuilder();
            serviceKeyBuilder.Append(Path.GetFileNameWithoutExtension(dllPath));
            serviceKeyBuilder.Append(':');
            serviceKeyBuilder.Append(typeName);
            return serviceKeyBuilder.ToString();
        }
        #endregion
    }
}
