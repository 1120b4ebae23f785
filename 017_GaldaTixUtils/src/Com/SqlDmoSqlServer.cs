/*
 * Wraps a newly created SQL-DMO server object. Disposal calls its Close first, ignoring any error,
 * and then lets the base class release the COM object.
 */
using System;

namespace GaldaTix.Utils.Com
{
    [CLSCompliant(false)]
    public sealed class SqlDmoSqlServer : ComObject<SQLDMO.SQLServer>
    {
        public SqlDmoSqlServer()
            : base(new SQLDMO.SQLServerClass())
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (Value != null)
            {
                try
                {
                    Value.Close();
                }
                catch (Exception) { }
            }

            // Неуправляемые ресурсы.
            base.Dispose(disposing);
        }
    }
}
