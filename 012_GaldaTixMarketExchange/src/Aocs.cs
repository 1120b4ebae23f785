using GaldaTix.Utils.Net;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Xml;
using System.Xml.Serialization;

namespace GaldaTix.MarketExchange
{
    /// <summary>
    /// Класс area of controls
    /// </summary>
    [XmlRoot(ElementName = "aocs")]
    public class Aocs
    {
        [XmlElement(ElementName = "aoc")]
        public List<Aoc> Items;

        /// <summary>
        /// Получить содержимое зоны ответственности из структуры XML.
        /// </summary>
        /// <param name="xml">Содержимое зоны ответственности в формате XML.</param>
        /// <returns>Разобранный объект.</returns>
        public static Aocs GetFromXml(string xml)
        {
            if (xml == null)
                return null;

            // Выполнить десериализацию из XML.
            var serializer = new XmlSerializer(typeof(Aocs));
            using (var reader = new StringReader(xml))
            return (Aocs)serializer.Deserialize(reader);
        }

        /// <summary>
        /// Получить общую информацию зоны ответственности.
        /// </summary>
        /// <param name="response">Ответ сервера HTTP.</param>
        /// <returns>Общая информация зоны ответственности.</returns>
        public static Aocs GetFromServerResponse(HttpWebResponse response)
        {
            // Получить тело ответа сервера в виде строки.
            string responseString = RequestUtils.ReadResponseAsString(response);

            // Если данные не получены, то вернуть пустой объект.
            if (string.IsNullOrEmpty(responseString))
                return null;

            // Прочитать общую информацию внутри тега areaOfControlResponse.
            using (var reader = XmlReader.Create(new StringReader(responseString)))
            {
                reader.ReadToFollowing("areaOfControlResponse");
                return GetFromXml(reader.ReadInnerXml());
            }
        }
    }

    /// <summary>
    /// Класс area of control
    /// </summary>
    public class Aoc
    {
        /// <summary>
        /// Id.
        /// </summary>
        [XmlAttribute(AttributeName = "id")]
        public int ID;

        /// <summary>
        /// Имя зоны.
        /// </summary>
        [XmlAttribute(AttributeName = "name")]
        public string Name;
    }
}
