// Stand-in for Visual Studio's data designer API (Microsoft.VisualStudio.Data: DataConnection,
// DataObjectEnumerator, DataReader, DataSourceInformation; Microsoft.VisualStudio.Data.AdoDotNet:
// AdoDotNetDataReader, AdoDotNetDataTableReader), which can't be had here. The host (Server
// Explorer; here a test or the README's example) makes a DataConnection over the provider's
// connection object, sets it as the enumerator's Site and reads the objects it enumerates.
using System;
using System.Data;
using System.Data.Common;
using System.Threading;

namespace Microsoft.VisualStudio.Data
{
    public enum DataConnectionState
    {
        Closed,
        Open
    }

    /// <summary>The designer's connection around the provider's own connection object.</summary>
    public class DataConnection
    {
        private readonly DbConnection mProviderObject;

        public DataConnection(DbConnection providerObject)
        {
            mProviderObject = providerObject;
            SourceInformation = new DataSourceInformation(providerObject);
        }

        public DataConnectionState State
        {
            get { return mProviderObject.State == ConnectionState.Open ? DataConnectionState.Open : DataConnectionState.Closed; }
        }

        public DataSourceInformation SourceInformation { get; private set; }

        public void Open()
        {
            mProviderObject.Open();
        }

        // 提供程序对象同一时刻只给一个调用方 (加锁, 用完解锁)
        public object GetLockedProviderObject()
        {
            Monitor.Enter(mProviderObject);
            return mProviderObject;
        }

        public void UnlockProviderObject()
        {
            Monitor.Exit(mProviderObject);
        }
    }

    /// <summary>Properties of the data source; DefaultCatalog is the connection's database.</summary>
    public class DataSourceInformation
    {
        private readonly DbConnection mConnection;

        internal DataSourceInformation(DbConnection connection)
        {
            mConnection = connection;
        }

        public object this[string propertyName]
        {
            get
            {
                if (propertyName == "DefaultCatalog") return mConnection.Database;
                throw new NotSupportedException(propertyName);
            }
        }
    }

    public abstract class DataObjectEnumerator
    {
        /// <summary>The connection the host sets before it asks for objects.</summary>
        public DataConnection Site { get; set; }

        protected DataConnection Connection
        {
            get { return Site; }
        }

        public abstract DataReader EnumerateObjects(string typeName, object[] items, object[] restrictions, string sort, object[] parameters);
    }

    /// <summary>The rows of enumerated objects, read by the host item by item.</summary>
    public abstract class DataReader : IDisposable
    {
        public abstract bool Read();
        public abstract object GetItem(string name);
        public abstract void Close();

        public void Dispose()
        {
            Close();
        }
    }
}

namespace Microsoft.VisualStudio.Data.AdoDotNet
{
    public class AdoDotNetDataReader : DataReader
    {
        private readonly IDataReader mReader;

        public AdoDotNetDataReader(IDataReader reader)
        {
            mReader = reader;
        }

        public override bool Read() { return mReader.Read(); }
        public override object GetItem(string name) { return mReader[name]; }
        public override void Close() { mReader.Close(); }
    }

    public class AdoDotNetDataTableReader : AdoDotNetDataReader
    {
        public AdoDotNetDataTableReader(DataTable table) : base(table.CreateDataReader())
        {
        }
    }
}
