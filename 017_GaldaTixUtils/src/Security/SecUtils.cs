/*
 * Checks a user name and password and grants LSA account rights, choosing the native path by
 * platform. On Windows NT, LogonUser calls LogonUserW and wraps the returned token in a
 * WindowsIdentity. Elsewhere it runs a PAM conversation that answers every prompt with the
 * password, then builds the identity from the name. AddAccountRights first performs a network
 * logon, so wrong credentials stop it before any right is changed. On Windows it then resolves the
 * account's SID and adds each requested right through an LSA policy handle; on other platforms it
 * only checks that a local account exists.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Principal;

namespace GaldaTix.Utils.Security
{
    /// <summary>
    /// Тип входа пользователя (значения LOGON32_LOGON_*).
    /// </summary>
    public enum LogonType
    {
        /// <summary>
        /// Values go unchanged to LogonUserW as the logon type, so they must equal the
        /// LOGON32_LOGON_* constants.
        /// </summary>
        Interactive = 2,
        Network = 3,
        Service = 5
    }

    /// <summary>
    /// Права учетной записи (LSA).
    /// </summary>
    public enum Privilege
    {
        /// <summary>
        /// Вход в качестве службы (SeServiceLogonRight).
        /// </summary>
        ServiceLogonName
    }

    /// <summary>
    /// Проверка входа пользователя и права учетных записей.
    /// Под Windows - вызовы advapi32; под Mono на Linux вход проверяет PAM.
    /// </summary>
    public static class SecUtils
    {
        #region Public methods

        /// <summary>
        /// Выполняет вход пользователя; при неверном имени или пароле бросает исключение.
        /// </summary>
        public static WindowsIdentity LogonUser(string user, string domain, SecureString password, LogonType logonType)
        {
            // An empty user is rejected before the password is unpacked; a null password is later
            // treated as an empty one.
            if (string.IsNullOrEmpty(user))
                throw new ArgumentNullException("user");
            // Both native paths take the password as plain text, so it is unpacked here once.
            var plain = SecureStringToString(password);
            // Any platform other than Win32NT goes through PAM, which throws SecurityException on
            // refusal, so the identity is built only for accepted credentials.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
            {
                PamAuthenticate(user, plain);
                return new WindowsIdentity(user);
            }

            IntPtr token;
            // The Win32 error is read right after the failed call; SetLastError on the import
            // keeps it valid.
            if (!NativeLogonUser(user, domain, plain, (int)logonType, Logon32ProviderDefault, out token))
                throw new Win32Exception(Marshal.GetLastWin32Error());
            try
            {
                // WindowsIdentity duplicates the token, so the handle can be closed in the finally
                // block whether or not construction succeeds.
                return new WindowsIdentity(token);
            }
            finally
            {
                CloseHandle(token);
            }
        }

        /// <summary>
        /// Создает защищенную строку из обычной.
        /// </summary>
        public static SecureString StringToSecureString(string value)
        {
            var result = new SecureString();
            // A null value yields an empty secure string; making it read-only stops later appends.
            foreach (var c in value ?? string.Empty)
                result.AppendChar(c);
            result.MakeReadOnly();
            return result;
        }

        /// <summary>
        /// Проверяет вход пользователя и добавляет его учетной записи права (LSA).
        /// Под Mono на Linux местной учетной записи права не нужны: только проверка, что она есть.
        /// </summary>
        public static void AddAccountRights(string user, string domain, string password, params Privilege[] privileges)
        {
            // The identity is disposed at once: the logon serves only as a credential check, and a
            // wrong name or password throws here before any right is touched.
            using (LogonUser(user, domain, StringToSecureString(password), LogonType.Network))
            {
            }
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
            {
                // getpwnam returns a null pointer when no local account has that name.
                if (getpwnam(user) == IntPtr.Zero)
                    throw new IdentityNotMappedException("Cannot map account name: " + user);
                return;
            }

            // Example: domain "CORP" and user "svc" give "CORP\svc"; without a domain the bare
            // name is resolved by NTAccount.
            var account = string.IsNullOrEmpty(domain) ? user : domain + "\\" + user;
            // Translate throws IdentityNotMappedException when the name cannot be mapped to a SID.
            var sid = (SecurityIdentifier)new NTAccount(account).Translate(typeof(SecurityIdentifier));
            // LSA takes the SID in binary form, so a buffer of exactly BinaryLength bytes is
            // filled.
            var sidBytes = new byte[sid.BinaryLength];
            sid.GetBinaryForm(sidBytes, 0);

            // LsaOpenPolicy needs the attributes struct zeroed except for Length; the empty system
            // name selects the local machine.
            var attributes = new LsaObjectAttributes { Length = Marshal.SizeOf(typeof(LsaObjectAttributes)) };
            var system = new LsaUnicodeString();
            IntPtr policy;
            // Look-up-names access is needed to add rights, and create-account access for accounts
            // that have no LSA entry yet.
            CheckLsa(LsaOpenPolicy(ref system, ref attributes, PolicyCreateAccount | PolicyLookupNames, out policy));
            try
            {
                // Each privilege is added in its own call; an error stops the loop, rights added
                // so far stay, and the finally blocks still free the string buffer and close the
                // policy.
                foreach (var privilege in privileges)
                {
                    // ToLsaString allocates unmanaged memory, which the inner finally frees after
                    // each call.
                    var right = ToLsaString(PrivilegeToRightName(privilege));
                    try
                    {
                        CheckLsa(LsaAddAccountRights(policy, sidBytes, new[] { right }, 1));
                    }
                    finally
                    {
                        Marshal.FreeHGlobal(right.Buffer);
                    }
                }
            }
            finally
            {
                LsaClose(policy);
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Maps the enum to the LSA right name; any unmapped value throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        private static string PrivilegeToRightName(Privilege privilege)
        {
            switch (privilege)
            {
                case Privilege.ServiceLogonName:
                    return "SeServiceLogonRight";
                default:
                    throw new ArgumentOutOfRangeException("privilege");
            }
        }

        private static string SecureStringToString(SecureString value)
        {
            if (value == null)
                return string.Empty;
            // The secure string is decrypted into zero-terminated unmanaged memory, copied into a
            // managed string, and the unmanaged copy is zeroed before it is freed.
            var ptr = Marshal.SecureStringToGlobalAllocUnicode(value);
            try
            {
                return Marshal.PtrToStringUni(ptr);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(ptr);
            }
        }

        /// <summary>
        /// Lengths are in bytes: Length excludes the two-byte terminator that StringToHGlobalUni
        /// writes and MaximumLength includes it, e.g. "SeServiceLogonRight" (19 chars) gives 38 and
        /// 40.
        /// </summary>
        private static LsaUnicodeString ToLsaString(string value)
        {
            return new LsaUnicodeString
                {
                    Buffer = Marshal.StringToHGlobalUni(value),
                    Length = (ushort)(value.Length * 2),
                    MaximumLength = (ushort)(value.Length * 2 + 2)
                };
        }

        /// <summary>
        /// LSA functions return NTSTATUS, where zero is success; any other value is converted to a
        /// Win32 error code for the exception.
        /// </summary>
        private static void CheckLsa(uint status)
        {
            if (status != 0)
                throw new Win32Exception(LsaNtStatusToWinError(status));
        }

        /// <summary>
        /// Проверка имени и пароля через PAM (служба "galdatix", без своего файла PAM берет "other").
        /// </summary>
        private static void PamAuthenticate(string user, string password)
        {
            // Every message, whatever its style, is answered with the password; each pam_response
            // is a reply pointer plus a retcode padded to pointer size, hence the two-pointer
            // stride, and the retcode is set to zero.
            PamConversation conversation = (int count, IntPtr messages, out IntPtr responses, IntPtr data) =>
                {
                    // каждый ответ - пароль; память освобождает PAM (free)
                    var size = IntPtr.Size * 2;
                    responses = Marshal.AllocHGlobal(size * count);
                    for (var i = 0; i < count; i++)
                    {
                        Marshal.WriteIntPtr(responses, i * size, Marshal.StringToHGlobalAnsi(password));
                        Marshal.WriteInt64(responses, i * size + IntPtr.Size, 0);
                    }
                    // Returning zero (PAM_SUCCESS) tells PAM the replies are ready.
                    return 0;
                };
            // PAM хранит указатель на pam_conv до pam_end, поэтому структура в неуправляемой памяти
            var conv = Marshal.AllocHGlobal(IntPtr.Size * 2);
            // pam_conv is laid out as the conversation function pointer followed by appdata_ptr,
            // which stays null.
            Marshal.WriteIntPtr(conv, Marshal.GetFunctionPointerForDelegate(conversation));
            Marshal.WriteIntPtr(conv, IntPtr.Size, IntPtr.Zero);
            IntPtr handle;
            // The service name selects the PAM configuration; if start fails no handle exists, so
            // only the conv block is freed before throwing.
            var result = pam_start("galdatix", user, conv, out handle);
            if (result != 0)
            {
                Marshal.FreeHGlobal(conv);
                throw new SecurityException(string.Format("Ошибка PAM при входе пользователя {0}: {1}", user, result));
            }
            try
            {
                // pam_authenticate checks the password, then pam_acct_mgmt checks that the account
                // may be used now; the first non-zero code becomes the error.
                result = pam_authenticate(handle, 0);
                if (result == 0)
                    result = pam_acct_mgmt(handle, 0);
                // The message text is read before pam_end, while the handle is still valid.
                if (result != 0)
                    throw new SecurityException(string.Format("Вход пользователя {0} не выполнен: {1}",
                        user, Marshal.PtrToStringAnsi(pam_strerror(handle, result))));
            }
            finally
            {
                // pam_end gets the last result so modules see how the transaction ended; conv is
                // freed only after it, and KeepAlive keeps the delegate behind the function
                // pointer alive until PAM is finished.
                pam_end(handle, result);
                Marshal.FreeHGlobal(conv);
                GC.KeepAlive(conversation);
            }
        }

        #endregion

        #region Native

        /// <summary>
        /// LOGON32_PROVIDER_DEFAULT lets the system choose the logon provider.
        /// </summary>
        private const int Logon32ProviderDefault = 0;
        private const int PolicyCreateAccount = 0x10;
        private const int PolicyLookupNames = 0x800;

        /// <summary>
        /// Mirrors LSA_UNICODE_STRING: lengths in bytes, and Buffer need not be zero-terminated.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct LsaUnicodeString
        {
            public ushort Length;
            public ushort MaximumLength;
            public IntPtr Buffer;
        }

        /// <summary>
        /// Mirrors LSA_OBJECT_ATTRIBUTES; LsaOpenPolicy reads none of its members, but the struct
        /// must be passed.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct LsaObjectAttributes
        {
            public int Length;
            public IntPtr RootDirectory;
            public IntPtr ObjectName;
            public int Attributes;
            public IntPtr SecurityDescriptor;
            public IntPtr SecurityQualityOfService;
        }

        /// <summary>
        /// Signature of the pam_conv callback: message count, message array, out reply array,
        /// appdata pointer.
        /// </summary>
        private delegate int PamConversation(int count, IntPtr messages, out IntPtr responses, IntPtr data);

        [DllImport("advapi32.dll", EntryPoint = "LogonUserW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool NativeLogonUser(string user, string domain, string password, int logonType,
            int logonProvider, out IntPtr token);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool CloseHandle(IntPtr handle);

        [DllImport("advapi32.dll")]
        private static extern uint LsaOpenPolicy(ref LsaUnicodeString systemName, ref LsaObjectAttributes attributes,
            int access, out IntPtr policy);

        [DllImport("advapi32.dll")]
        private static extern uint LsaAddAccountRights(IntPtr policy, byte[] accountSid, LsaUnicodeString[] rights, int count);

        [DllImport("advapi32.dll")]
        private static extern uint LsaClose(IntPtr policy);

        [DllImport("advapi32.dll")]
        private static extern int LsaNtStatusToWinError(uint status);

        /// <summary>
        /// getpwnam returns a pointer into libc's own storage that is not freed; only null versus
        /// non-null is used.
        /// </summary>
        [DllImport("libc")]
        private static extern IntPtr getpwnam(string name);

        /// <summary>
        /// Loaded only when the PAM path runs; pam_start takes the service name, the user and the
        /// pam_conv pointer.
        /// </summary>
        [DllImport("libpam.so.0")]
        private static extern int pam_start(string service, string user, IntPtr conversation, out IntPtr handle);

        [DllImport("libpam.so.0")]
        private static extern int pam_authenticate(IntPtr handle, int flags);

        [DllImport("libpam.so.0")]
        private static extern int pam_acct_mgmt(IntPtr handle, int flags);

        [DllImport("libpam.so.0")]
        private static extern int pam_end(IntPtr handle, int status);

        [DllImport("libpam.so.0")]
        private static extern IntPtr pam_strerror(IntPtr handle, int error);

        #endregion
    }
}
