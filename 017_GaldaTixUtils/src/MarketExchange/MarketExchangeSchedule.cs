/*
 * Maps rows of the exchange-schedule table to objects and writes them back. Loading by the parent
 * exchange-schema id reads every row first and then resolves each row's linked schema from the
 * import or export table, as its IsImportSchema flag selects. UpdateInsert inserts when Id is 0
 * and reads back the new identity; otherwise it compares the stored row with this object and
 * updates only what SqlGenerator reports as changed. Each connection-string overload opens its own
 * connection, delegates to the SqlConnection overload and closes the connection afterwards.
 * Equality and hashing use Id alone.
 */
namespace GaldaTix.Utils.MarketExchange
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Diagnostics.CodeAnalysis;

    using GaldaTix.Utils.Data;
    using GaldaTix.Utils.Db;

    [SqlTable(@"Схемы обмена расписания")]
    public class MarketExchangeSchedule
    {
        /// <summary>
        /// The parameter is the parent exchange-schema id. NOLOCK lets the read proceed without
        /// shared locks, so it can see uncommitted rows.
        /// </summary>
        private const string CmdSelectAllByParentId = @"SELECT * FROM [Схемы Обмена Расписания] (NOLOCK) WHERE [Код схемы обмена]={0}";

        private const string CmdSelectOne = @"SELECT * FROM [Схемы Обмена Расписания] (NOLOCK) WHERE [Код записи]={0}";

        private const string CmdDelete = @"DELETE FROM [Схемы Обмена Расписания] WHERE [Код записи]={0}";

        /// <summary>
        /// Wraps a generated INSERT so the same batch returns the new key. SCOPE_IDENTITY comes
        /// back as a numeric value, which is why UpdateInsert casts it through decimal.
        /// </summary>
        private const string CmdExecuteAndGetIdentity = @"{0}; SELECT SCOPE_IDENTITY();";

        private const string CmdUpdateLastExchangeTime = @"UPDATE [Схемы Обмена Расписания] SET [Время последнего обмена]={0} WHERE [Код записи]={1}";

        /// <summary>
        /// Built once from this type and shared by all instances. It produces the INSERT and UPDATE
        /// text used by UpdateInsert and HaveChanges.
        /// </summary>
        private static readonly SqlGenerator TheSqlGenerator = new SqlGenerator(typeof(MarketExchangeSchedule));

        /// <summary>
        /// LoadLinkedSchema writes this field directly, bypassing the setter, so LinkedSchemaId
        /// keeps the value read from the row even when no schema is found.
        /// </summary>
        private IMarketSchema _linkedSchema;

        /// <summary>
        /// Used for rows read from the database, where every key is already known.
        /// </summary>
        public MarketExchangeSchedule(int id, int exchangeSchemaId, int linkedSchemaId, bool isImportSchema, Schedule schedule)
        {
            this.Id = id;
            this.ExchangeSchemaId = exchangeSchemaId;
            this.IsImportSchema = isImportSchema;
            this.LinkedSchemaId = linkedSchemaId;
            this.Schedule = schedule;
        }

        /// <summary>
        /// Builds an unsaved schedule. Id 0 makes UpdateInsert insert it, and LinkedSchemaId stays
        /// 0 until LinkedSchema is assigned.
        /// </summary>
        public MarketExchangeSchedule(int exchangeSchemaId, bool isImportSchema, Schedule schedule)
        {
            this.Id = 0;
            this.ExchangeSchemaId = exchangeSchemaId;
            this.IsImportSchema = isImportSchema;
            this.Schedule = schedule;
        }

        [SqlColumn(@"Код записи", AutoIncrement = true)]
        public int Id { get; private set; }

        /// <summary>
        /// The Schedule is spread over five columns. CreateMarketExchangeSchedule reads these same
        /// columns back as integers to rebuild it, so both places must change together.
        /// </summary>
        [SqlMultiColumns("Begin", "Начало", "TotalMinutes")]
        [SqlMultiColumns("End", "Конец", "TotalMinutes")]
        [SqlMultiColumns("DayOfWeek", "Дни недели")]
        [SqlMultiColumns("Period", "Период", "TotalMinutes")]
        [SqlMultiColumns("DayOfMonth", "День месяца")]
        public Schedule Schedule { get; set; }

        /// <summary>
        /// Has no column attribute. It is set only from the row (left at DateTime.MinValue when the
        /// column is DBNull) or by UpdateLastExchangeTime's own statement.
        /// </summary>
        public DateTime LastExchangeTime { get; private set; }

        [SqlColumn(@"Код схемы обмена")]
        public int ExchangeSchemaId { get; set; }

        [SqlColumn(@"Код связанной схемы")]
        public int LinkedSchemaId { get; private set; }

        [SqlColumn(@"Схема импорта")]
        public bool IsImportSchema { get; private set; }

        public IMarketSchema LinkedSchema
        {
            get
            {
                return _linkedSchema;
            }

            // Keeps LinkedSchemaId in step with the assigned schema, so value must not be null.
            set
            {
                _linkedSchema = value;
                this.LinkedSchemaId = _linkedSchema.Id;
            }
        }

        public string ScheduleTextDescription
        {
            get
            {
                return Schedule.ToTextDescription();
            }
        }

        /// <summary>
        /// When no linked schema is loaded, for example because SelectById found no row, this
        /// returns the placeholder text.
        /// </summary>
        public string LinkedSchemaName
        {
            get
            {
                if (LinkedSchema != null)
                {
                    return LinkedSchema.Name;
                }

                return "<Ошибка>";
            }
        }

        /// <summary>
        /// Asks the generator for an UPDATE from this object to the other one. A null or empty
        /// statement means no column differs.
        /// </summary>
        public bool HaveChanges(MarketExchangeSchedule newExchangeSchedule)
        {
            string sql = TheSqlGenerator.BuildUpdate(this, newExchangeSchedule);
            return !string.IsNullOrEmpty(sql);
        }

        public static List<MarketExchangeSchedule> SelectAllByParentId(string connectionString, int schemaId)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                try
                {
                    return SelectAllByParentId(connection, schemaId);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// All rows are read and the reader is closed before any linked schema is loaded. Each
        /// LoadLinkedSchema call runs its own query on the same connection, and a SqlConnection
        /// cannot run a second command while a reader is still open on it without MARS.
        /// </summary>
        public static List<MarketExchangeSchedule> SelectAllByParentId(SqlConnection connection, int schemaId)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            List<MarketExchangeSchedule> schedules = new List<MarketExchangeSchedule>();

            string sql = string.Format(CmdSelectAllByParentId, schemaId);
            using (SqlDataReader reader = connection.ExecuteReader(sql))
            {
                while (reader.Read())
                {
                    var marketExchangeSchedule = CreateMarketExchangeSchedule(reader);

                    schedules.Add(marketExchangeSchedule);
                }

                reader.Close();

                foreach (var schedule in schedules)
                {
                    schedule.LoadLinkedSchema(connection);
                }
            }

            return schedules;
        }

        /// <summary>
        /// Every column except the last exchange time is cast directly, so DBNull in any of them
        /// throws InvalidCastException. The period value is the first argument to the Schedule
        /// constructor.
        /// </summary>
        private static MarketExchangeSchedule CreateMarketExchangeSchedule(IDataRecord reader)
        {
            MarketExchangeSchedule marketExchangeSchedule = new MarketExchangeSchedule(
                (int)reader["Код записи"],
                (int)reader["Код схемы обмена"],
                (int)reader["Код связанной схемы"],
                (bool)reader["Схема импорта"],
                new Schedule(
                    new ScheduleTime((int)reader["Период"]),
                    new ScheduleTime((int)reader["Начало"]),
                    new ScheduleTime((int)reader["Конец"]),
                    (ScheduleDayOfWeek)(int)reader["Дни недели"],
                    (int)reader["День месяца"]));
            object lastExchangeTime = reader["Время последнего обмена"];
            if (lastExchangeTime != DBNull.Value)
            {
                marketExchangeSchedule.LastExchangeTime = (DateTime)lastExchangeTime;
            }

            return marketExchangeSchedule;
        }

        public void UpdateLastExchangeTime(string connectionString, DateTime lastExportTime)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                try
                {
                    UpdateLastExchangeTime(connection, lastExportTime);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// The row must already be saved. The in-memory LastExchangeTime changes only after the
        /// UPDATE has run without throwing.
        /// </summary>
        public void UpdateLastExchangeTime(SqlConnection connection, DateTime lastExchangeTime)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            if (this.Id == 0)
            {
                throw new MarketExchangeSchemaException("Попытка обновления 'Время последнего экспорта' не созданого MarketExchangeSchem");
            }

            using (SqlCommand command = connection.CreateCommand())
            {
                // The date is turned into SQL text by ConvertUtils and placed into the statement,
                // together with this row's key.
                command.CommandText = string.Format(CmdUpdateLastExchangeTime,
                    ConvertUtils.DateTimeToSqlString(lastExchangeTime), this.Id);
                command.ExecuteNonQuery();
            }
            LastExchangeTime = lastExchangeTime;
        }

        public void Delete(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                try
                {
                    this.Delete(connection);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Runs on the connection without a transaction and does not check Id first.
        /// </summary>
        public void Delete(SqlConnection connection)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            connection.ExecuteNonQuery(string.Format(CmdDelete, this.Id));
        }

        /// <summary>
        /// Takes part in the caller's transaction with a 360-second timeout. Committing or rolling
        /// back is left to the caller.
        /// </summary>
        public void Delete(SqlConnection connection, SqlTransaction transaction)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            if (transaction == null)
            {
                throw new ArgumentNullException("transaction");
            }

            using (SqlCommand command = connection.CreateCommand())
            {
                command.Transaction = transaction;
                command.CommandText = string.Format(CmdDelete, this.Id);
                command.CommandType = CommandType.Text;
                command.CommandTimeout = 360;
                command.ExecuteNonQuery();
            }
        }

        public void UpdateInsert(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                try
                {
                    UpdateInsert(connection);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Chooses between insert and update by Id: 0 means insert, anything else means update.
        /// </summary>
        public void UpdateInsert(SqlConnection connection)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            if (this.Id == 0)
            {
                string sql = TheSqlGenerator.BuildInsert(this);
                // If the generator produces no INSERT, nothing is written and Id stays 0.
                if (string.IsNullOrEmpty(sql))
                {
                    return;
                }

                using (SqlTransaction transaction = connection.BeginTransaction())
                {
                    try
                    {
                        using (SqlCommand command = connection.CreateCommand())
                        {
                            command.Transaction = transaction;
                            command.CommandTimeout = 360;
                            command.CommandText = string.Format(CmdExecuteAndGetIdentity, sql);
                            command.CommandType = CommandType.Text;
                            using (SqlDataReader reader = command.ExecuteReader())
                            {
                                if (reader.Read())
                                {
                                    // The identity is read inside the transaction and assigned
                                    // before the commit. The reader yields it as decimal, which is
                                    // then narrowed to int.
                                    this.Id = (int)(decimal)reader[0];
                                }
                                else
                                {
                                    throw new InvalidOperationException("Ошибка получения [Код записи] расписания схемы обмена");
                                }

                                reader.Close();
                            }

                            transaction.Commit();
                        }
                    }
                    catch
                    {
                        transaction.Rollback();
                        throw;
                    }
                }

                return;
            }

            // The update path compares against the stored row. If no row has this Id, the method
            // returns without writing anything.
            using (SqlDataReader reader = connection.ExecuteReader(string.Format(CmdSelectOne, this.Id)))
            {
                if (!reader.Read())
                {
                    return;
                }

                MarketExchangeSchedule oldMarketExchangeSchedule = CreateMarketExchangeSchedule(reader);

                // The reader is closed before the transaction and command start on the same
                // connection.
                reader.Close();

                // The generator compares the stored values with this object's values. An empty
                // result means nothing changed, so no statement runs.
                string sql = TheSqlGenerator.BuildUpdate(
                    oldMarketExchangeSchedule,
                    this);
                if (string.IsNullOrEmpty(sql))
                {
                    return;
                }

                using (SqlTransaction transaction = connection.BeginTransaction())
                {
                    try
                    {
                        using (SqlCommand command = connection.CreateCommand())
                        {
                            command.Transaction = transaction;
                            command.CommandTimeout = 360;
                            // The generated UPDATE has no row filter, so the key condition is
                            // appended here.
                            command.CommandText = string.Format("{0} WHERE [Код записи]={1}", sql, this.Id);
                            command.CommandType = CommandType.Text;
                            command.ExecuteNonQuery();
                        }

                        transaction.Commit();
                    }
                    catch
                    {
                        transaction.Rollback();
                        throw;
                    }
                }
            }
        }

        /// <summary>
        /// IsImportSchema decides which table is queried. A missing row leaves the field null,
        /// which LinkedSchemaName and ToString handle.
        /// </summary>
        private void LoadLinkedSchema(SqlConnection connection)
        {
            if (IsImportSchema)
            {
                _linkedSchema = MarketImportSchema.SelectById(connection, LinkedSchemaId);
            }
            else
            {
                this._linkedSchema = MarketExportSchema.SelectById(connection, LinkedSchemaId);
            }
        }

        public override string ToString()
        {
            return string.Format(
                "{0}: {1}",
                LinkedSchema == null ? "Нет схемы" : LinkedSchemaName,
                Schedule.ToTextDescription());
        }

        /// <summary>
        /// Only the exact same runtime type can be equal, and then only Id is compared. Two unsaved
        /// schedules both have Id 0, so they compare equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            if ((obj == null) || (GetType() != obj.GetType()))
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            MarketExchangeSchedule item = (MarketExchangeSchedule)obj;
            return this.Id == item.Id;
        }

        public override int GetHashCode()
        {
            return this.Id.GetHashCode();
        }
    }
}
