using System;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using GaldaTix.Utils.Security;

namespace GaldaTix.Utils.Net
{
    /// <summary>
    /// Сетевой ресурс.
    /// </summary>
    /// <remarks>
    /// Информация получена с <a href="http://msdn.microsoft.com/ru-ru/library/windows/desktop/bb525929.aspx"/>
    /// </remarks>
    public sealed class NetShare
    {
        /// <summary>
        /// Получает имя общего ресурса.
        /// </summary>
        /// <value>Имя общего ресурса.</value>
        public String Name { get; private set; }

        /// <summary>
        /// Получает локальный путь к общему ресурсу.
        /// </summary>
        /// <value>
        /// Локальный путь к общему ресурсу.
        /// </value>
        public String LocalPath { get; private set; }

        /// <summary>
        /// Получает тип общего ресурса.
        /// </summary>
        /// <value>Тип общего ресурса.</value>
        public NetShareType ShareType { get; private set; }

        /// <summary>
        /// Получает описание общего ресурса.
        /// </summary>
        /// <value>
        /// Описание общего ресурса.
        /// </value>
        public String Remark { get; private set; }

        /// <summary>
        /// Получает максимальное количество одновременного подключения к общему ресурсу.
        /// </summary>
        /// <value>
        /// Максимальное количество одновременного подключения к общему ресурсу или -1, если
        /// количество одновременного подключения не ограничено.
        /// </value>
        public Int32 MaxUses { get; private set; }

        /// <summary>
        /// Получает текущее количество подключения к общему ресурсу.
        /// </summary>
        /// <value>Текущее количество подключения к общему ресурсу.</value>
        public Int32 CurrentUses { get; private set; }

        /// <summary>
        /// Получает security descriptor для общего ресурса или пустую ссылку, если security
        /// descriptor не установлен.
        /// </summary>
        /// <value>
        /// Security descriptor для общего ресурса или пустая ссылка, если security descriptor не
        /// установлен.
        /// </value>
        public RawSecurityDescriptor SecurityDescriptor { get; private set; }

        /// <summary>
        /// Получает признак, указывающий, является ли общий ресурс специальным.
        /// </summary>
        /// <value>
        /// <b>True</b> если общий ресурс специальный, иначе - <b>False</b>.
        /// </value>
        /// <remarks>
        /// Диски с именами &quot;E$&quot;, &quot;C$&quot; и т.д. являются специальными общими ресурсами,
        /// которые здесь представлены административными внутренними ресурсами.
        /// </remarks>
        public Boolean Special { get; private set; }

        /// <summary>
        /// Получает признак, указывающий, является ли общий ресурс временным.
        /// </summary>
        /// <value>
        /// <b>True</b> если общий ресурс временный, иначе - <b>False</b>.
        /// </value>
        /// <remarks>
        /// В отличие от постоянных общих ресурсов временный не сохраняется за новый сеанс работы
        /// по указанный компьютер.
        /// </remarks>
        public Boolean Temporary { get; private set; }

        internal NetShare(NativeMethods.SHARE_INFO_502 shareInfo)
        {
            Name = shareInfo.shi502_netname;
            LocalPath = shareInfo.shi502_path;
            Remark = shareInfo.shi502_remark;
            MaxUses = (int) shareInfo.shi502_max_uses;
            CurrentUses = (int) shareInfo.shi502_current_uses;
            SecurityDescriptor = shareInfo.shi502_security_descriptor == IntPtr.Zero
                                     ? null
                                     : CreateSecurityDescriptor(shareInfo.shi502_security_descriptor);
            ShareType = (NetShareType) (shareInfo.shi502_type & 3);
            Special = (shareInfo.shi502_type & 0x80000000) != 0;
            Temporary = (shareInfo.shi502_type & 0x40000000) != 0;
        }

        private static RawSecurityDescriptor CreateSecurityDescriptor(IntPtr securityDescriptor)
        {
            if (!UnsafeNativeMethods.IsValidSecurityDescriptor(securityDescriptor))
                return null;

            var length = UnsafeNativeMethods.GetSecurityDescriptorLength(securityDescriptor);
            if (Marshal.GetLastWin32Error() != 0)
                return null;

            var buffer = new Byte[length];
            Marshal.Copy(securityDescriptor, buffer, 0, length);
            return new RawSecurityDescriptor(buffer, 0);
        }
    }
}
