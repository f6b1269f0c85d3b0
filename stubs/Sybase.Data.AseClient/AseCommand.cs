// Stand-in for the Sybase ASE ADO.NET provider's command (Sybase.Data.AseClient.AseCommand), which
// can't be had here: the database stand-in's command (DbStandIn.StandInCommand) on the SQLite file,
// which reads the ASE server's Transact-SQL (StandInSql). The server's errors are AseExceptions.
using System;
using System.Data;
using System.Data.Common;
using DbStandIn;

namespace Sybase.Data.AseClient
{
    public sealed class AseCommand : StandInCommand
    {
        public AseCommand() : base(null)
        {
        }

        internal AseCommand(AseConnection connection) : base(connection)
        {
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            try { return base.ExecuteDbDataReader(behavior); }
            catch (DbException e) when (!(e is AseException)) { throw new AseException(e.Message, e); }
        }

        public override int ExecuteNonQuery()
        {
            try { return base.ExecuteNonQuery(); }
            catch (DbException e) when (!(e is AseException)) { throw new AseException(e.Message, e); }
        }

        public override object ExecuteScalar()
        {
            try { return base.ExecuteScalar(); }
            catch (DbException e) when (!(e is AseException)) { throw new AseException(e.Message, e); }
        }
    }
}
