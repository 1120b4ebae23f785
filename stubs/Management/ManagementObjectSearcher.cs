// Заменяет System.Management (WMI, служба Windows, которой здесь нет) в том, что вызывает диалог
// пользователей менеджера: запрос WQL "SELECT * FROM Win32_UserAccount [WHERE Свойство='значение']"
// отвечает локальными учётными записями этой машины (/etc/passwd) с доменом Environment.UserDomainName.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management
{
    /// <summary>
    /// Запрос WQL к классу Win32_UserAccount; условие WHERE — одно сравнение свойства со строкой
    /// (в кавычках ' с экранированием \), без учёта регистра, как в WQL.
    /// </summary>
    public class ManagementObjectSearcher : Component
    {
        private static readonly Regex Wql = new Regex(@"^\s*SELECT\s+\*\s+FROM\s+Win32_UserAccount(?:\s+WHERE\s+(\w+)\s*=\s*'((?:[^'\\]|\\.)*)')?\s*$",
            RegexOptions.IgnoreCase);

        private readonly string queryString;

        public ManagementObjectSearcher(string queryString)
        {
            this.queryString = queryString;
        }

        public ManagementObjectCollection Get()
        {
            var query = Wql.Match(queryString);
            if (!query.Success)
            {
                throw new NotSupportedException("Запрос WQL не поддерживается заменой System.Management: " + queryString);
            }
            var accounts = File.ReadAllLines("/etc/passwd")
                .Select(line => line.Split(':'))
                .Where(fields => fields.Length >= 7)
                .Select(fields => new ManagementObject(new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
                {
                    { "Name", fields[0] },
                    { "FullName", fields[4].Split(',')[0] },
                    { "Domain", Environment.UserDomainName },
                }));
            if (query.Groups[1].Success)
            {
                var value = Regex.Replace(query.Groups[2].Value, @"\\(.)", "$1");
                accounts = accounts.Where(a => string.Equals(Convert.ToString(a[query.Groups[1].Value]), value, StringComparison.OrdinalIgnoreCase));
            }
            return new ManagementObjectCollection(accounts.ToList());
        }
    }

    /// <summary>
    /// Найденные объекты WMI.
    /// </summary>
    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        private readonly List<ManagementObject> objects;

        internal ManagementObjectCollection(List<ManagementObject> objects)
        {
            this.objects = objects;
        }

        public IEnumerator GetEnumerator()
        {
            return objects.GetEnumerator();
        }

        /// <summary>
        /// Список объектов в памяти; освобождать, в отличие от перечислителя WMI, нечего.
        /// </summary>
        public void Dispose()
        {
        }
    }

    /// <summary>
    /// Объект WMI: значения его свойств по имени.
    /// </summary>
    public class ManagementObject
    {
        private readonly Dictionary<string, object> properties;

        internal ManagementObject(Dictionary<string, object> properties)
        {
            this.properties = properties;
        }

        public object this[string propertyName]
        {
            get { return properties[propertyName]; }
        }
    }
}
