/*
 * Extension methods that build and run SqlCommand objects on an SqlConnection. Every command is
 * created by CreateMsSqlCommand, which fixes the command type to Text and applies a 360-second
 * timeout before any overload adjusts it. The "Fmt" overloads build command text with
 * String.Format, while the others attach SqlParameter objects. Only the ExecuteNonQuery overloads
 * that take a CommandType or a parameter list open a closed connection, and they close it again
 * afterwards; all other overloads need an open connection. ExecuteNonQuerySp goes through that
 * opening overload as a stored procedure and returns the procedure's RETURN value. The reader
 * overloads hand the SqlDataReader to the caller, who must dispose it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace GaldaTix.Utils.Db
{
    public static class MsSqlExtension
    {
        /// <summary>
        /// Every helper here creates its commands through this method, so changing
        /// MsSqlCommandTimeout changes the timeout for all of them.
        /// </summary>
        public static SqlCommand CreateMsSqlCommand(this SqlConnection cnn, string commandText)
        {
            var cmd = cnn.CreateCommand();
            cmd.CommandText = commandText;
            cmd.CommandType = System.Data.CommandType.Text;
            cmd.CommandTimeout = MsSqlCommandTimeout;
            return cmd;
        }

        public static SqlCommand CreateMsSqlCommand(this SqlConnection connection, string format, params object[] args)
        {
            if (format == null)
            {
                throw new ArgumentNullException("format");
            }
            if (args == null)
            {
                throw new ArgumentNullException("args");
            }

            // Values are inserted as text, not as SqlParameters, so (".. WHERE id={0}", 7)
            // produces ".. WHERE id=7".
            return CreateMsSqlCommand(connection, String.Format(format, args));
        }

        public static int ExecuteNonQuery(this SqlConnection connection, string commandText)
        {
            // A null transaction means the command is not enlisted; SqlCommand rejects this while
            // the connection has a pending local transaction.
            return ExecuteNonQuery(connection, null, commandText);
        }

        /// <summary>
        /// This overload does not open the connection, and it returns the affected-row count from
        /// SqlCommand.ExecuteNonQuery.
        /// </summary>
        public static int ExecuteNonQuery(this SqlConnection connection, SqlTransaction tran, string commandText)
        {
            if (commandText == null)
            {
                throw new ArgumentNullException("commandText");
            }

            using (var cmd = connection.CreateMsSqlCommand(commandText))
            {
                if (tran != null)
                {
                    cmd.Transaction = tran;
                }

                return cmd.ExecuteNonQuery();
            }
        }

        public static int ExecuteNonQuery(this SqlConnection connection, string commandText, params SqlParameter[] parameters)
        {
            return ExecuteNonQuery(connection, CommandType.Text, commandText, new List<SqlParameter>(parameters));
        }

        public static int ExecuteNonQuery(this SqlConnection connection, string commandText, List<SqlParameter> parameters)
        {
            return ExecuteNonQuery(connection, CommandType.Text, commandText, parameters);
        }

        public static int ExecuteNonQuery(this SqlConnection connection, CommandType commandType, string commandText, params SqlParameter[] parameters)
        {
            return ExecuteNonQuery(connection, commandType, commandText, new List<SqlParameter>(parameters));
        }

        public static int ExecuteNonQuery(this SqlConnection cnn, CommandType commandType, string commandText, List<SqlParameter> parameters)
        {
            // An empty string is rejected here as well as null, unlike the transaction overload,
            // which only checks for null.
            if (string.IsNullOrEmpty(commandText))
            {
                throw new ArgumentNullException("commandText");
            }

            // The original state is recorded so that finally restores it. A connection opened here
            // is closed again even when the command throws, and one that was already open stays
            // open.
            var closeConnection = cnn.State == System.Data.ConnectionState.Closed;
            if (closeConnection)
            {
                cnn.Open();
            }

            try
            {
                using (SqlCommand cmd = cnn.CreateMsSqlCommand(commandText))
                {
                    // The command type is overwritten after CreateMsSqlCommand set Text, so
                    // StoredProcedure callers pass a procedure name as commandText.
                    cmd.CommandType = commandType;
                    // A null or empty list simply runs the command without parameters.
                    if (parameters != null && parameters.Count > 0)
                    {
                        foreach (var parameter in parameters)
                        {
                            cmd.Parameters.Add(parameter);
                        }
                    }

                    return cmd.ExecuteNonQuery();
                }
            }
            finally
            {
                if (closeConnection)
                {
                    cnn.Close();
                }
            }
        }

        public static int ExecuteNonQueryFmt(this SqlConnection connection, string format, params object[] args)
        {
            return ExecuteNonQueryFmt(connection, null, format, args);
        }

        public static int ExecuteNonQueryFmt(this SqlConnection cnn, SqlTransaction tran, string format, params object[] args)
        {
            if (format == null)
            {
                throw new ArgumentNullException("format");
            }

            using (var cmd = cnn.CreateMsSqlCommand(format, args))
            {
                if (tran != null)
                {
                    cmd.Transaction = tran;
                }

                return cmd.ExecuteNonQuery();
            }
        }

        public static int ExecuteNonQuerySp(this SqlConnection connection, string commandText, params SqlParameter[] parameters)
        {
            // The array is copied into a new list, so the return parameter added below goes into
            // the copy and not into the caller's array.
            return ExecuteNonQuerySp(connection, commandText, new List<SqlParameter>(parameters));
        }

        public static int ExecuteNonQuerySp(this SqlConnection connection, string commandText, List<SqlParameter> parameters)
        {
            // add return parameter
            var returnSqlParameter = parameters.Find(p => p.Direction == ParameterDirection.ReturnValue);
            if (returnSqlParameter == null)
            {
                returnSqlParameter = new SqlParameter
                {
                    ParameterName = "Return",
                    SqlDbType = SqlDbType.Int,
                    Direction = ParameterDirection.ReturnValue
                }; parameters.Add(returnSqlParameter);
            }

            connection.ExecuteNonQuery(CommandType.StoredProcedure, commandText, parameters);
            // Value is read after execution and unboxed, so RETURN -1 yields -1, which
            // MarketDbUtils treats as failure.
            return (int)returnSqlParameter.Value;
        }

        public static object ExecuteScalar(this SqlConnection connection, string commandText)
        {
            if (commandText == null)
            {
                throw new ArgumentNullException("commandText");
            }

            using (var cmd = connection.CreateMsSqlCommand(commandText))
            {
                // The result is the first column of the first row: null when there are no rows,
                // and DBNull when that value is SQL NULL.
                return cmd.ExecuteScalar();
            }
        }

        public static object ExecuteScalar(this SqlConnection connection, string commandText, params SqlParameter[] parameters)
        {
            return ExecuteScalar(connection, CommandType.Text, commandText, parameters);
        }

        public static object ExecuteScalar(this SqlConnection connection, CommandType commandType, string commandText, params SqlParameter[] parameters)
        {
            if (commandText == null)
            {
                throw new ArgumentNullException("commandText");
            }

            using (var cmd = connection.CreateMsSqlCommand(commandText))
            {
                cmd.CommandType = commandType;
                for (int i = 0; i < parameters.Length; i++)
                {
                    cmd.Parameters.Add(parameters[i]);
                }

                return cmd.ExecuteScalar();
            }
        }

        public static object ExecuteScalarFmt(this SqlConnection connection, string format, params object[] args)
        {
            if (format == null)
            {
                throw new ArgumentNullException("format");
            }

            using (var cmd = connection.CreateMsSqlCommand(format, args))
            {
                return cmd.ExecuteScalar();
            }
        }

        public static SqlDataReader ExecuteReader(this SqlConnection connection, string commandText)
        {
            if (commandText == null)
            {
                throw new ArgumentNullException("commandText");
            }

            // The command is not disposed here; the caller owns the returned reader and must close
            // it before the connection runs another command.
            return connection.CreateMsSqlCommand(commandText).ExecuteReader();
        }

        public static SqlDataReader ExecuteReader(this SqlConnection connection, string commandText, params SqlParameter[] parameters)
        {
            if (string.IsNullOrEmpty(commandText))
            {
                throw new ArgumentNullException("commandText");
            }
            if (parameters == null)
            {
                throw new ArgumentNullException("parameters");
            }
            // These parameter overloads reject an empty array, so parameterless queries must use
            // the overloads without parameters.
            if (parameters.Length == 0)
            {
                throw new ArgumentException("Количество параметров не может быть равным нулю", "parameters");
            }

            var cmd = connection.CreateMsSqlCommand(commandText);
            for (int i = 0; i < parameters.Length; i++)
            {
                cmd.Parameters.Add(parameters[i]);
            }

            return cmd.ExecuteReader();
        }

        public static SqlDataReader ExecuteReader(this SqlConnection connection, CommandBehavior behavior, string commandText)
        {
            if (commandText == null)
            {
                throw new ArgumentNullException("commandText");
            }

            // Passing CommandBehavior.CloseConnection, for example, closes the connection when the
            // returned reader is closed.
            return connection.CreateMsSqlCommand(commandText).ExecuteReader(behavior);
        }

        public static SqlDataReader ExecuteReader(this SqlConnection connection, CommandType commandType, string commandText, params SqlParameter[] parameters)
        {
            if (string.IsNullOrEmpty(commandText))
            {
                throw new ArgumentNullException("commandText");
            }
            if (parameters == null)
            {
                throw new ArgumentNullException("parameters");
            }
            if (parameters.Length == 0)
            {
                throw new ArgumentException("Количество параметров не может быть равным нулю", "parameters");
            }

            var cmd = connection.CreateMsSqlCommand(commandText);
            for (int i = 0; i < parameters.Length; i++)
            {
                cmd.Parameters.Add(parameters[i]);
            }

            // The type only needs to be set before ExecuteReader, so assigning it after the
            // parameters are added is equivalent.
            cmd.CommandType = commandType;
            return cmd.ExecuteReader();
        }

        public static SqlDataReader ExecuteReader(this SqlConnection connection, CommandBehavior behavior, string commandText, params SqlParameter[] parameters)
        {
            if (string.IsNullOrEmpty(commandText))
            {
                throw new ArgumentNullException("commandText");
            }
            if (parameters == null)
            {
                throw new ArgumentNullException("parameters");
            }
            if (parameters.Length == 0)
            {
                throw new ArgumentException("Количество параметров не может быть равным нулю", "parameters");
            }

            var cmd = connection.CreateMsSqlCommand(commandText);
            for (int i = 0; i < parameters.Length; i++)
            {
                cmd.Parameters.Add(parameters[i]);
            }

            return cmd.ExecuteReader(behavior);
        }

        public static SqlDataReader ExecuteReaderFmt(this SqlConnection connection, string format, params object[] args)
        {
            if (format == null)
            {
                throw new ArgumentNullException("format");
            }
            if (args == null)
            {
                throw new ArgumentNullException("args");
            }

            return connection.CreateMsSqlCommand(string.Format(format, args)).ExecuteReader();
        }

        public static SqlDataReader ExecuteReaderFmt(this SqlConnection connection, System.Data.CommandBehavior behavior, string format, params object[] args)
        {
            if (format == null)
            {
                throw new ArgumentNullException("format");
            }
            if (args == null)
            {
                throw new ArgumentNullException("args");
            }

            return connection.CreateMsSqlCommand(string.Format(format, args)).ExecuteReader(behavior);
        }

        public static void AddWithValue(this List<SqlParameter> parameterList, string parameterName, object parameterValue)
        {
            if (parameterList == null)
            {
                // A null list is ignored without error, and no parameter is added.
                return;
            }

            parameterList.Add(new SqlParameter(parameterName, parameterValue));
        }

        /// <summary>
        /// SqlCommand.CommandTimeout is in seconds, so 360 allows six minutes per command.
        /// </summary>
        private const int MsSqlCommandTimeout = 360;
    }
}
