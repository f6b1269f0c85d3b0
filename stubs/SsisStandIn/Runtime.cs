// Stand-in for the SSIS runtime's connection managers (Microsoft.SqlServer.Dts.Runtime:
// ConnectionManager, DtsConvert; Microsoft.SqlServer.Dts.Runtime.Wrapper: IDTSConnectionManager100,
// ConnectionManagerAdoNet, DataType), which can't be had here. The ADO.NET connection manager makes
// its connection through the provider factory registered under its invariant name.
using System.Data.Common;

namespace Microsoft.SqlServer.Dts.Runtime.Wrapper
{
    public enum DataType
    {
        DT_I2, DT_I4, DT_R4, DT_R8, DT_CY, DT_DATE, DT_BOOL, DT_DECIMAL,
        DT_I1, DT_UI1, DT_UI2, DT_UI4, DT_I8, DT_UI8, DT_FILETIME, DT_GUID, DT_BYTES, DT_STR,
        DT_WSTR, DT_NUMERIC, DT_DBDATE, DT_DBTIME, DT_DBTIME2, DT_DBTIMESTAMP, DT_DBTIMESTAMP2,
        DT_DBTIMESTAMPOFFSET, DT_IMAGE, DT_TEXT, DT_NTEXT
    }

    /// <summary>A connection manager of the package: its name and the object behind it.</summary>
    public class IDTSConnectionManager100
    {
        public string Name { get; set; }
        public object InnerObject { get; set; }
    }

    /// <summary>ADO.NET connection manager: a new connection of the provider (invariant name) per acquire.</summary>
    public class ConnectionManagerAdoNet
    {
        public string ProviderInvariantName { get; set; }
        public string ConnectionString { get; set; }

        public object AcquireConnection(object txn)
        {
            DbConnection conn = DbProviderFactories.GetFactory(ProviderInvariantName).CreateConnection();
            conn.ConnectionString = ConnectionString;
            return conn;
        }
    }
}

namespace Microsoft.SqlServer.Dts.Runtime
{
    using Microsoft.SqlServer.Dts.Runtime.Wrapper;

    public class ConnectionManager
    {
        private readonly IDTSConnectionManager100 mInner;

        internal ConnectionManager(IDTSConnectionManager100 inner)
        {
            mInner = inner;
        }

        public string Name { get { return mInner.Name; } }
        public object InnerObject { get { return mInner.InnerObject; } }
    }

    public static class DtsConvert
    {
        public static ConnectionManager GetWrapper(IDTSConnectionManager100 connectionManager)
        {
            return new ConnectionManager(connectionManager);
        }
    }
}
