// Stands in for SQL Server, which can't be had here: this provider factory hands the program's
// stored procedure calls on to MariaDB (see StandInCommand).
using System.Data.Common;
using MySqlConnector;

namespace SqlServerStandIn
{
    public sealed class StandInFactory : DbProviderFactory
    {
        public static readonly StandInFactory Instance = new StandInFactory();

        public override DbConnection CreateConnection() => new StandInConnection();
        public override DbCommand CreateCommand() => new StandInCommand();
        public override DbParameter CreateParameter() => new MySqlParameter();
    }
}
