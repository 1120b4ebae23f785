/*
 * Holds an agent's numeric id and a name that is never null, since the private constructor turns
 * null into an empty string.
 */
using System.Collections.Generic;
using System.Data.SqlClient;

namespace GaldaTix.ChicagoExchange {
	public sealed class Agent {
		private Agent(int id, string name) {
			Id = id;
			Name = name ?? string.Empty;
		}
	
		public int Id { get; private set; }
		public string Name { get; private set; }
	
		public static ICollection<Agent> LoadAgents(SqlConnection cnn) {
			return new List<Agent>();
		}
	}
}
