// Stand-in for the Sybase ASE ADO.NET provider's connection, factory, data adapter and exception
// (Sybase.Data.AseClient.AseConnection, AseClientFactory, AseDataAdapter, AseException), which
// can't be had here. The connection is the database stand-in's (DbStandIn.StandInConnection, ASE
// dialect): a server and database name the SQLite file StandInDataFolder/<server>/<database>.db;
// its commands' Transact-SQL and the ASE catalog are read by DbStandIn (StandInSql, StandInCatalog).
using System;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using DbStandIn;

namespace Sybase.Data.AseClient
{
    public sealed class AseConnection : StandInConnection
    {
        public AseConnection() : base(eStandInDialect.Ase)
        {
        }

        /// <summary>
        /// Registers this provider machine-wide: the DbProviderFactories entry of the invariant name
        /// Sybase.Data.AseClient in the machine configuration (under Mono
        /// /etc/mono/4.5/machine.config) names AseClientFactory. The stand-in has no native driver,
        /// so the driver file name is not used.
        /// </summary>
        public static void Register(string driverDll)
        {
            string file = RuntimeEnvironment.SystemConfigurationFile;
            string text = Regex.Replace(File.ReadAllText(file), @"\s*<(add|remove)\b[^>]*\binvariant=""Sybase\.Data\.AseClient""[^>]*/>", "");
            string entry = "  <add name=\"Sybase ASE stand-in\" invariant=\"Sybase.Data.AseClient\" description=\"SQLite stand-in\" type=\""
                + typeof(AseClientFactory).AssemblyQualifiedName + "\" />\n\t  ";
            File.WriteAllText(file, text.Insert(text.IndexOf("</DbProviderFactories>"), entry));
        }

        protected override DbCommand CreateDbCommand()
        {
            return new AseCommand(this);
        }
    }

    /// <summary>Stand-in of the provider's factory, registered under Sybase.Data.AseClient.</summary>
    public sealed class AseClientFactory : StandInFactory
    {
        public static readonly new AseClientFactory Instance = new AseClientFactory();

        private AseClientFactory() : base(eStandInDialect.Ase)
        {
        }

        public override DbConnection CreateConnection()
        {
            return new AseConnection();
        }

        public override DbDataAdapter CreateDataAdapter()
        {
            return new AseDataAdapter();
        }
    }

    /// <summary>Fill / FillSchema run through SelectCommand.</summary>
    public sealed class AseDataAdapter : DbDataAdapter
    {
    }

    /// <summary>An error of the server (here SQLite's) on a command.</summary>
    public sealed class AseException : DbException
    {
        public AseException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
