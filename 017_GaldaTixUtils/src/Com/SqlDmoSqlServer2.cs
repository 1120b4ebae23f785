/*
 * Wraps a newly created SQL-DMO SQLServer2 object. Disposal calls its Close first, ignoring any
 * error, and then lets the base class release the COM object.
 */
using System;

namespace GaldaTix.Utils.Com
{
    [CLSCompliant(false)]
    public sealed class SqlDmoSqlServer2 : ComObject<SQLDMO.SQLServer2>
    {
        public SqlDmoSqlServer2()
            : base(new SQLDMO.SQLServer2Class())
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
