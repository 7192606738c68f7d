// Stands in for SQL Server, which can't be had here: takes LINQ to SQL's text
// "EXEC @RETURN_VALUE = [dbo].[sp_name] @a = @p0 OUTPUT, @b = @p1" and hands it on to MariaDB as a
// call of the procedure sp_name with the named parameters (OUTPUT ones as InputOutput); then copies
// the OUTPUT values back into @p0.. and sets @RETURN_VALUE to 0.
using System;
using System.Data;
using System.Data.Common;
using System.Text.RegularExpressions;
using MySqlConnector;

namespace SqlServerStandIn
{
    public sealed class StandInCommand : DbCommand
    {
        static readonly Regex Exec = new Regex(@"^\s*EXEC\s+@RETURN_VALUE\s*=\s*\[dbo\]\.\[(?<proc>\w+)\]\s*(?<args>.*)$", RegexOptions.Singleline | RegexOptions.IgnoreCase);
        static readonly Regex Arg = new Regex(@"^\s*@(?<name>\w+)\s*=\s*(?<value>@\w+)(?<output>\s+OUTPUT)?\s*$", RegexOptions.IgnoreCase);

        // Holds the parameters LINQ to SQL adds (@p0.., @RETURN_VALUE).
        readonly MySqlCommand holder = new MySqlCommand();

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get; set; }
        protected override DbTransaction DbTransaction { get; set; }
        protected override DbParameterCollection DbParameterCollection => holder.Parameters;

        protected override DbParameter CreateDbParameter() => new MySqlParameter();
        public override void Cancel() { }
        public override void Prepare() { }

        public override int ExecuteNonQuery()
        {
            string[] outputs;
            using (var call = BuildCall(out outputs))
            {
                int rows = call.ExecuteNonQuery();
                CopyBack(call, outputs);
                return rows;
            }
        }

        public override object ExecuteScalar()
        {
            using (var reader = ExecuteDbDataReader(CommandBehavior.Default))
                return reader.Read() ? reader.GetValue(0) : null;
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            string[] outputs;
            var call = BuildCall(out outputs);
            var reader = call.ExecuteReader(behavior);
            CopyBack(call, outputs);
            return reader;
        }

        // Builds the MariaDB procedure call; outputs[i] names the parameter (@p0..) that receives
        // the value of the call's i-th parameter, or is null for an input one.
        MySqlCommand BuildCall(out string[] outputs)
        {
            var m = Exec.Match(CommandText ?? "");
            if (!m.Success) throw new NotSupportedException("The SQL Server stand-in runs only procedure calls: " + CommandText);
            var call = new MySqlCommand(m.Groups["proc"].Value, ((StandInConnection)DbConnection).Inner, (MySqlTransaction)DbTransaction)
            {
                CommandType = CommandType.StoredProcedure,
                CommandTimeout = CommandTimeout,
            };
            string args = m.Groups["args"].Value.Trim();
            string[] parts = args.Length == 0 ? new string[0] : args.Split(',');
            outputs = new string[parts.Length];
            for (int i = 0; i < parts.Length; i++)
            {
                var a = Arg.Match(parts[i]);
                if (!a.Success) throw new NotSupportedException("Unexpected argument in: " + CommandText);
                var source = holder.Parameters[a.Groups["value"].Value];
                var p = call.Parameters.AddWithValue(a.Groups["name"].Value, source.Value ?? DBNull.Value);
                if (a.Groups["output"].Success)
                {
                    p.Direction = ParameterDirection.InputOutput;
                    outputs[i] = source.ParameterName;
                }
            }
            return call;
        }

        void CopyBack(MySqlCommand call, string[] outputs)
        {
            for (int i = 0; i < outputs.Length; i++)
                if (outputs[i] != null) holder.Parameters[outputs[i]].Value = call.Parameters[i].Value;
            if (holder.Parameters.Contains("@RETURN_VALUE")) holder.Parameters["@RETURN_VALUE"].Value = 0;
        }
    }
}
