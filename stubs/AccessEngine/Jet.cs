// Stand-in for the Access database engine (Jet/ACE), which cannot be had on Linux. An .mdb path
// is opened as an SQLite file through the ADO.NET provider Mono registers as "Mono.Data.Sqlite"
// (Debian's libsqlite3), and the Jet-only forms of this project's SQL are rewritten for SQLite:
// DELETE * FROM, SELECT TOP n, UPDATE a INNER JOIN b ON ... SET ... WHERE ..., one-argument ISNULL(x).
// [Brackets] and IIF SQLite takes as they are; names compare without regard to case, as in Jet.
using System.Data.Common;
using System.IO;
using System.Text.RegularExpressions;

namespace AccessEngine
{
    public static class Jet
    {
        static readonly DbProviderFactory Factory = DbProviderFactories.GetFactory("Mono.Data.Sqlite");
        const RegexOptions Opt = RegexOptions.IgnoreCase | RegexOptions.Singleline;

        /// <summary>Opens an existing database file; a missing file is an error, as in Jet.</summary>
        public static DbConnection OpenDatabase(string path)
        {
            if (!File.Exists(path)) throw new FileNotFoundException("Could not find file '" + path + "'.", path);
            DbConnection cn = Factory.CreateConnection();
            cn.ConnectionString = "Data Source=" + path;
            cn.Open();
            return cn;
        }

        /// <summary>Creates a new, empty database file (DAO's DBEngine.CreateDatabase); fails if it exists.</summary>
        public static void CreateDatabase(string path)
        {
            using (new FileStream(path, FileMode.CreateNew)) { }
        }

        /// <summary>A command on the connection holding the SQL in the form SQLite runs.</summary>
        public static DbCommand CreateCommand(DbConnection cn, string sql)
        {
            DbCommand cmd = cn.CreateCommand();
            cmd.CommandText = ToSqlite(sql);
            return cmd;
        }

        /// <summary>Rewrites the Jet-only forms; string literals are left alone.</summary>
        public static string ToSqlite(string sql)
        {
            // Even parts lie outside '...' literals, odd parts are the literals.
            string[] p = Regex.Split(sql, "('(?:[^']|'')*')");
            for (int i = 0; i < p.Length; i += 2)
                p[i] = Regex.Replace(p[i], @"\bISNULL\s*\(\s*([^(),]+?)\s*\)", "($1 IS NULL)", Opt);
            p[0] = Regex.Replace(p[0], @"^(\s*DELETE)\s+\*\s+(FROM)\b", "$1 $2", Opt);
            sql = string.Concat(p).Trim();

            Match m = Regex.Match(sql, @"^SELECT\s+TOP\s+(\d+)\s+(.*?)\s*(;?)$", Opt);
            if (m.Success) return "SELECT " + m.Groups[2].Value + " LIMIT " + m.Groups[1].Value + m.Groups[3].Value;

            // UPDATE t AS x INNER JOIN u AS y ON c SET x.a = y.a, ... WHERE w
            //   -> UPDATE t AS x SET a = y.a, ... FROM u AS y WHERE (c) AND (w)   (SQLite 3.33+)
            m = Regex.Match(sql, @"^UPDATE\s+(.+?)\s+INNER\s+JOIN\s+(.+?)\s+ON\s+(.+?)\s+SET\s+(.+?)(?:\s+WHERE\s+(.+?))?\s*;?$", Opt);
            if (m.Success)
            {
                string set = Regex.Replace(m.Groups[4].Value, @"(^|,)\s*[\w\[\]]+\.([\w\[\]]+)\s*=", "$1 $2 =");
                string where = m.Groups[5].Success ? " AND (" + m.Groups[5].Value + ")" : "";
                return "UPDATE " + m.Groups[1].Value + " SET " + set + " FROM " + m.Groups[2].Value
                    + " WHERE (" + m.Groups[3].Value + ")" + where + ";";
            }
            return sql;
        }
    }
}
