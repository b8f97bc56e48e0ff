// Stand-in for System.Data.OleDb, which Mono does not implement. Filters.vb names its classes as
// OleDb.* through the System.Data import; this global namespace OleDb takes those names and hands
// each call on to System.Data.Odbc, so the connection string is an ODBC one. Only the members
// Filters.vb calls are here.
using System.Data;
using System.Data.Odbc;

namespace OleDb
{
    public class OleDbConnection
    {
        internal readonly OdbcConnection Odbc = new OdbcConnection();
        public string ConnectionString { get { return Odbc.ConnectionString; } set { Odbc.ConnectionString = value; } }
        public void Open() { Odbc.Open(); }
        public void Close() { Odbc.Close(); }
    }

    public class OleDbParameter
    {
        internal readonly OdbcParameter Odbc;
        public OleDbParameter(string name, object value) { Odbc = new OdbcParameter(name, value); }
    }

    public class OleDbParameterCollection
    {
        private readonly OdbcParameterCollection mOdbc;
        internal OleDbParameterCollection(OdbcParameterCollection odbc) { mOdbc = odbc; }
        public OleDbParameter Add(OleDbParameter p) { mOdbc.Add(p.Odbc); return p; }
        public void Clear() { mOdbc.Clear(); }
    }

    public class OleDbCommand
    {
        internal readonly OdbcCommand Odbc = new OdbcCommand();
        private OleDbConnection mConnection;
        public OleDbCommand() { Parameters = new OleDbParameterCollection(Odbc.Parameters); }
        /// <summary>
        /// Setting null throws here, since value.Odbc is read at once; the OleDbCommand of
        /// System.Data.OleDb takes a null Connection.
        /// </summary>
        public OleDbConnection Connection { get { return mConnection; } set { mConnection = value; Odbc.Connection = value.Odbc; } }
        public string CommandText { get { return Odbc.CommandText; } set { Odbc.CommandText = value; } }
        public OleDbParameterCollection Parameters { get; private set; }
        public OleDbDataReader ExecuteReader() { return new OleDbDataReader(Odbc.ExecuteReader()); }
        public int ExecuteNonQuery() { return Odbc.ExecuteNonQuery(); }
    }

    public class OleDbDataReader
    {
        private readonly OdbcDataReader mOdbc;
        internal OleDbDataReader(OdbcDataReader odbc) { mOdbc = odbc; }
        public bool HasRows { get { return mOdbc.HasRows; } }
        public bool Read() { return mOdbc.Read(); }
        public object this[string name] { get { return mOdbc[name]; } }
        public void Close() { mOdbc.Close(); }
    }

    public class OleDbDataAdapter
    {
        private readonly OleDbCommand mCommand;
        public OleDbDataAdapter(OleDbCommand command) { mCommand = command; }
        public int Fill(DataSet ds, string table) { return new OdbcDataAdapter(mCommand.Odbc).Fill(ds, table); }
    }
}
