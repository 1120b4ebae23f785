using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace GaldaTix.MarketExchange
{
    /// <summary>
    /// Ответ сервера Veeroute.
    /// </summary>
    [XmlRoot(ElementName = "apiResponse")]
    public class VeerouteErrors
    {
        #region Свойства

        /// <summary>
        /// Список ошибок
        /// </summary>
        [XmlElement(ElementName = "error")]
        public List<VeerouteError> Items;

        #endregion

        #region Методы

        /// <summary>
        /// Строку с ответом сервера
        /// </summary>
        /// <param name="xml"> Строка с ответом, возвращает null, если на вход был передан null</param>
        public static VeerouteErrors GetFromApiResponse(string xml)
        {
            if (xml == null)
                return null;

            // Выполнить десериализацию из XML.
            var serializer = new XmlSerializer(typeof(VeerouteErrors));
            using (var reader = new StringReader(xml))
                return (VeerouteErrors)serializer.Deserialize(reader);
        }

        #endregion
    }

    /// <summary>
    /// Ошибка от сервера Veeroute
    /// </summary>
    public class VeerouteError
    {
        #region Свойства

        /// <summary>
        /// Код ошибки
        /// </summary>
        [XmlElement(ElementName = "errorCode")]
        public int ErrorCode;

        /// <summary>
        /// Сообщение об ошибке
        /// </summary>
        [XmlElement(ElementName = "errorMessage")]
        public string ErrorMessage;

        #endregion
    }
}
