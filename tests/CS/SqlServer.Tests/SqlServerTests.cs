using System;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace SqlServer.Tests
{
    // Starts the SQL Server stand-in on a free loopback port with a new database file from 006's schema.
    public sealed class StandIn : IDisposable
    {
        readonly Process process;
        readonly string db = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");
        public readonly string ConnectionString;

        public StandIn()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory, root = dir;
            while (!Directory.Exists(Path.Combine(root, "006_TORBELIO"))) root = Path.GetDirectoryName(root);
            process = Process.Start(new ProcessStartInfo("mono", string.Format("\"{0}\" --db \"{1}\" --schema \"{2}\" --listen 127.0.0.1:0",
                Path.Combine(dir, "SqlServer.exe"), db, Path.Combine(root, "006_TORBELIO", "data", "terminal.sql")))
            { UseShellExecute = false, RedirectStandardOutput = true });
            string line = process.StandardOutput.ReadLine();
            ConnectionString = "Data Source=127.0.0.1," + line.Substring(line.LastIndexOf(':') + 1) + ";User ID=sa;Password=x;Initial Catalog=terminal";
        }

        public void Dispose() { process.Kill(); process.WaitForExit(); foreach (var f in new[] { db, db + "-wal", db + "-shm" }) File.Delete(f); }
    }

    public class SqlServerTests : IClassFixture<StandIn>
    {
        readonly SqlConnection connection;

        public SqlServerTests(StandIn standIn)
        {
            connection = new SqlConnection(standIn.ConnectionString);
            connection.Open();
        }

        [Fact]
        public void BatchInsertReturnsIdentityAndParameterisedSelectReadsRow()
        {
            var id = new SqlCommand("INSERT INTO [dbo].[TerminalServer] (IPAddress, Port, DescriptionShort) VALUES ('10.0.0.1', 3389, N'srv1') SELECT SCOPE_IDENTITY() AS [ID]", connection).ExecuteScalar();
            var select = new SqlCommand("SELECT * FROM TerminalServer WHERE ID = @ID AND Enabled = @Enabled", connection);
            select.Parameters.AddWithValue("@ID", id);
            select.Parameters.AddWithValue("@Enabled", true);
            var table = new DataTable();
            table.Load(select.ExecuteReader());
            Assert.Equal("srv1", table.Rows[0]["DescriptionShort"]);
            Assert.Equal(3389, table.Rows[0]["Port"]);
        }

        [Fact]
        public void StoredProcedureRunsItsBodyWithTheParameters()
        {
            new SqlCommand("INSERT INTO TerminalTSGServer (TSGServerName, TSGAddress) VALUES ('gw', 'gw.example')", connection).ExecuteNonQuery();
            var call = new SqlCommand("Terminal_TSGServer_GetByName", connection) { CommandType = CommandType.StoredProcedure };
            call.Parameters.AddWithValue("TSGServerName", "GW");
            using (var reader = call.ExecuteReader())
            {
                Assert.True(reader.Read());
                Assert.Equal("gw.example", reader["TSGAddress"]);
            }
        }

        [Fact]
        public void BadStatementRaisesSqlException()
        {
            Assert.Throws<SqlException>(() => new SqlCommand("SELECT * FROM NoSuchTable", connection).ExecuteNonQuery());
        }
    }
}
