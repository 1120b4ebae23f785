/*
 * Reads trade agents from a database: the SelectAgents resource query runs on the given
 * connection, and each row becomes an Agent that holds its integer code and its name.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using GaldaTix.Utils.Db;
using GaldaTix.PdaExchange.Properties;

namespace GaldaTix.PdaExchange
{
    public sealed class Agent
    {
        private Agent(int id, String name)
        {
            Id = id;
            Name = name ?? String.Empty;
        }

        public Int32 Id { get; private set; }

        public String Name { get; private set; }

        public static ICollection<Agent> LoadAgents(SqlConnection cnn)
        {
            var result = new List<Agent>();
            using (var reader = cnn.ExecuteReader(RS.SelectAgents))
            {
                while (reader.Read())
                {
                    // The id column is cast straight to Int32, so a null or non-integer code
                    // throws. A null name instead becomes an empty string.
                    var id = (Int32)reader["Код торгового агента"];
                    var val = reader["ФИО агента"];
                    var name = String.Empty;
                    if (!Convert.IsDBNull(val))
                        name = (String)val;
                    result.Add(new Agent(id, name));
                }
                reader.Close();
            }
            return result;
        }
    }
}
