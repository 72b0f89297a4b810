// Stand-in for the Jet OLE DB provider (System.Data.OleDb), which works on Windows only: only the
// members that drasario calls, handing the work on to SQLite through Microsoft.Data.Sqlite.
using System.Data.Common;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace System.Data.OleDb
{
	public class OleDbTransaction
	{
	}

	public class OleDbConnection
	{
		internal SqliteConnection sqlite;

		public string ConnectionString { get; set; } = "";

		// Opens the Data Source of the connection string as a SQLite file; a missing file is not
		// created, so a wrong path fails as it does with Jet.
		public void Open()
		{
			DbConnectionStringBuilder cadena = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
			sqlite = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = (string)cadena["Data Source"], Mode = SqliteOpenMode.ReadWrite }.ToString());
			sqlite.Open();
		}

		public void Close()
		{
			sqlite?.Close();
		}
	}

	public class OleDbParameterCollection
	{
		internal readonly SqliteParameterCollection sqlite;

		internal OleDbParameterCollection(SqliteParameterCollection parametros)
		{
			sqlite = parametros;
		}

		// Jet binds each "?" to the parameters in the order they were added, whatever their names,
		// so the n-th parameter is named for the n-th placeholder.
		public void AddWithValue(string parameterName, object value)
		{
			sqlite.AddWithValue("@p" + (sqlite.Count + 1), value);
		}
	}

	public class OleDbCommand
	{
		private readonly SqliteCommand sqlite = new SqliteCommand();
		private readonly OleDbConnection conexion;

		public OleDbCommand(string cmdText, OleDbConnection connection)
		{
			int numero = 0;
			// Jet's "select top N ..." is SQLite's "select ... limit N".
			cmdText = Regex.Replace(cmdText, @"^\s*select\s+top\s+(\d+)\s+(.*)$", "select $2 limit $1", RegexOptions.IgnoreCase | RegexOptions.Singleline);
			sqlite.CommandText = Regex.Replace(cmdText, @"\?", m => "@p" + ++numero);
			conexion = connection;
			Parameters = new OleDbParameterCollection(sqlite.Parameters);
		}

		public OleDbTransaction Transaction { get; set; }

		public int CommandTimeout { get; set; }

		public OleDbParameterCollection Parameters { get; }

		internal SqliteCommand Preparar()
		{
			sqlite.Connection = conexion.sqlite;
			return sqlite;
		}

		public int ExecuteNonQuery()
		{
			return Preparar().ExecuteNonQuery();
		}

		public OleDbDataReader ExecuteReader()
		{
			return new OleDbDataReader(Preparar().ExecuteReader());
		}
	}

	public class OleDbDataReader : IDisposable
	{
		private readonly SqliteDataReader sqlite;

		internal OleDbDataReader(SqliteDataReader lector)
		{
			sqlite = lector;
		}

		public object this[string name] => sqlite[name];

		public bool Read()
		{
			return sqlite.Read();
		}

		public void Dispose()
		{
			sqlite.Dispose();
		}
	}

	public class OleDbDataAdapter
	{
		private readonly OleDbCommand comando;

		public OleDbDataAdapter(OleDbCommand selectCommand)
		{
			comando = selectCommand;
		}

		// Fills a new table of that name; query gives each statement a DataSet of its own.
		public int Fill(DataSet dataSet, string srcTable)
		{
			DataTable tabla = dataSet.Tables.Add(srcTable);
			using (SqliteDataReader lector = comando.Preparar().ExecuteReader())
				tabla.Load(lector);
			return tabla.Rows.Count;
		}
	}
}
