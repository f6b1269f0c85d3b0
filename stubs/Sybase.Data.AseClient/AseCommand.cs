// Stand-in for the Sybase ASE ADO.NET provider's command (Sybase.Data.AseClient.AseCommand), which
// can't be had here: the database stand-in's command (DbStandIn.StandInCommand) on the SQLite file.
// Of the ASE server's Transact-SQL it reads the two forms that SQLite lacks and the callers send:
// select items "alias = expression" and names "database.owner.object" (the owners and the
// database are the one SQLite file). The server's errors are AseExceptions.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Text;
using System.Text.RegularExpressions;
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

        public override string CommandText
        {
            get { return base.CommandText; }
            set { base.CommandText = value == null ? null : TranslateSql(value); }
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

        private static readonly Regex rxLiteral = new Regex("'(?:[^']|'')*'|\"(?:[^\"]|\"\")*\"");
        private static readonly Regex rxThreePart = new Regex(@"(?<![\w.\]])(?:[A-Za-z_]\w*|\[[^\]]*\])\.(?:\w*|\[[^\]]*\])\.([A-Za-z_#]\w*|\[[^\]]*\])");
        private static readonly Regex rxSelect = new Regex(@"\bselect\s+(?:distinct\s+)?", RegexOptions.IgnoreCase);
        private static readonly Regex rxListEnd = new Regex(@"\G(?:from|into|where|union|group|order|having)\b", RegexOptions.IgnoreCase);
        private static readonly Regex rxAlias = new Regex(@"^(\s*)(\[[^\]]+\]|[A-Za-z_]\w*)\s*=(.*?)(\s*)$", RegexOptions.Singleline);

        /// <summary>
        /// Transact-SQL -> SQLite: "db.owner.object" (also "db..object") becomes "object", a select
        /// item "alias = expression" becomes "expression AS alias". String literals stay as they are.
        /// </summary>
        internal static string TranslateSql(string sql)
        {
            List<string> literals = new List<string>();
            string s = rxLiteral.Replace(sql, m => { literals.Add(m.Value); return "\u0001" + (literals.Count - 1) + "\u0001"; });
            s = rxThreePart.Replace(s, "$1");
            s = SelectAliases(s);
            return Regex.Replace(s, "\u0001(\\d+)\u0001", m => literals[int.Parse(m.Groups[1].Value)]);
        }

        private static string SelectAliases(string s)
        {
            Match m = rxSelect.Match(s);
            if (!m.Success) return s;
            int start = m.Index + m.Length, itemStart = start, depth = 0, i = start;
            List<string> items = new List<string>();
            for (; i < s.Length; i++)
            {
                char c = s[i];
                if (c == '(') depth++;
                else if (c == ')') { if (depth == 0) break; depth--; }
                else if (depth == 0 && c == ',') { items.Add(s.Substring(itemStart, i - itemStart)); itemStart = i + 1; }
                else if (depth == 0 && (i == 0 || !(char.IsLetterOrDigit(s[i - 1]) || s[i - 1] == '_')) && rxListEnd.IsMatch(s, i)) break;
            }
            items.Add(s.Substring(itemStart, i - itemStart));
            StringBuilder sb = new StringBuilder(s.Substring(0, start));
            for (int n = 0; n < items.Count; n++)
            {
                Match a = rxAlias.Match(items[n]);
                if (n > 0) sb.Append(',');
                sb.Append(a.Success ? a.Groups[1].Value + SelectAliases(a.Groups[3].Value.Trim()) + " AS " + a.Groups[2].Value + a.Groups[4].Value : SelectAliases(items[n]));
            }
            return sb.Append(SelectAliases(s.Substring(i))).ToString();
        }
    }
}
