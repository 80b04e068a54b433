// Stand-in shim, not the real OleDb provider: the OleDb classes the part uses, on the Jet stand-in
// (Stubs.Jet, SQLite underneath).
namespace System.Data.OleDb
{
    public class OleDbConnection : Stubs.Jet.JetConnection
    {
        public OleDbConnection(string connectionString) : base(connectionString)
        {
        }
    }

    public class OleDbCommand : Stubs.Jet.JetCommand<OleDbDataReader>
    {
        public OleDbCommand(string sql, OleDbConnection connection) : base(sql, connection)
        {
        }
    }

    public class OleDbDataAdapter : Stubs.Jet.JetDataAdapter
    {
        public OleDbDataAdapter(string sql, OleDbConnection connection) : base(sql, connection)
        {
        }
    }

    public class OleDbDataReader : Stubs.Jet.JetDataReader
    {
    }
}
