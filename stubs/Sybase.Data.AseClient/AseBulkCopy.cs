// Stand-in for the Sybase ASE ADO.NET provider's bulk copy (Sybase.Data.AseClient.AseBulkCopy),
// which can't be had here: the rows go into the destination table of the connection's SQLite file,
// source column n into the table's column n (the provider's default mapping, by position).
using System;
using System.Data;
using System.Data.Common;
using System.Text;

namespace Sybase.Data.AseClient
{
    public sealed class AseBulkCopy : IDisposable
    {
        private readonly AseConnection mConnection;

        public AseBulkCopy(AseConnection connection)
        {
            mConnection = connection;
        }

        public string DestinationTableName { get; set; }

        public void WriteToServer(DataTable table)
        {
            using (DbCommand cmd = mConnection.CreateCommand())
            {
                // 目标表的列名 (按位置对应源列)
                cmd.CommandText = "SELECT * FROM " + DestinationTableName + " WHERE 1 = 0";
                StringBuilder cols = new StringBuilder(), values = new StringBuilder();
                using (DbDataReader r = cmd.ExecuteReader())
                {
                    for (int i = 0; i < table.Columns.Count; i++)
                    {
                        cols.Append(i == 0 ? "" : ", ").Append('"').Append(r.GetName(i).Replace("\"", "\"\"")).Append('"');
                        values.Append(i == 0 ? "@p0" : ", @p" + i);
                    }
                }
                cmd.CommandText = "INSERT INTO " + DestinationTableName + " (" + cols + ") VALUES (" + values + ")";
                foreach (DataRow row in table.Rows)
                {
                    cmd.Parameters.Clear();
                    for (int i = 0; i < table.Columns.Count; i++)
                    {
                        DbParameter p = cmd.CreateParameter();
                        p.ParameterName = "@p" + i;
                        p.Value = row[i];
                        cmd.Parameters.Add(p);
                    }
                    cmd.ExecuteNonQuery();
                }
            }
        }

        public void Dispose()
        {
        }
    }
}
