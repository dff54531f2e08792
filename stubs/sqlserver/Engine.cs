// Part of the SQL Server stand-in (see Program.cs): the databases, each one SQLite file in the
// data folder, and what SQL Server itself executes (USE, CREATE/DROP/ALTER DATABASE, BACKUP and
// RESTORE DATABASE, sp_databases, sp_delete_database_backuphistory, SET). Ordinary statements run
// in SQLite with foreign keys enforced; SQLite's errors come back under SQL Server's numbers.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    class Column
    {
        public string Name, Table;
        public char Type;   // i int, l bigint, b bit, r real, f float, d decimal, t datetime, s nvarchar
        public int Length = 8000;
        public byte Precision = 18, Scale;
        public bool Nullable = true, Key, Identity;
    }

    class Result
    {
        public List<Column> Columns;
        public List<object[]> Rows = new List<object[]>();
        public bool Browse;
        public string TableName;
        public int CurCmd;
        public long Count;
    }

    class Engine : IDisposable
    {
        public static string DataDir, Root;
        public string Database;
        SqliteConnection connection;
        bool formatOnly, browse;

        public static string DatabaseFile(string name)
        {
            return Directory.GetFiles(DataDir, "*.sqlite").FirstOrDefault(f => Path.GetFileNameWithoutExtension(f).Equals(name, StringComparison.OrdinalIgnoreCase));
        }

        public static void CreateDatabase(string name)
        {
            SqliteConnection.CreateFile(Path.Combine(DataDir, name + ".sqlite"));
        }

        /// <summary>A Windows path as Mono with MONO_IOMAP=all finds it from the client's folder
        /// (Root): backslashes become slashes, and each part matches an existing one in any case.</summary>
        public static string MapPath(string path)
        {
            if (path.StartsWith("/")) return path;
            string result = Root;
            foreach (string part in path.Split('\\', '/'))
            {
                string exact = Path.Combine(result, part);
                string match = Directory.Exists(result) ? Directory.GetFileSystemEntries(result).FirstOrDefault(e => Path.GetFileName(e).Equals(part, StringComparison.OrdinalIgnoreCase)) : null;
                result = File.Exists(exact) || Directory.Exists(exact) || match == null ? exact : match;
            }
            return result;
        }

        public bool Use(string name)
        {
            string file = DatabaseFile(name);
            if (file == null) return false;
            Dispose();
            connection = new SqliteConnection("Data Source=" + file + ";Version=3;");
            connection.Open();
            Run("PRAGMA foreign_keys = ON; PRAGMA busy_timeout = 10000;");
            Database = Path.GetFileNameWithoutExtension(file);
            return true;
        }

        public void Dispose()
        {
            if (connection != null) connection.Dispose();
            connection = null;
        }

        void Run(string sql)
        {
            using (SqliteCommand command = new SqliteCommand(sql, connection)) command.ExecuteNonQuery();
        }

        static readonly HashSet<string> Starts = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            { "USE", "ALTER", "BACKUP", "RESTORE", "EXEC", "EXECUTE", "DROP", "CREATE", "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "DECLARE" };
        static readonly Regex TokenPattern = new Regex(@"\s+|--[^\n]*|/\*.*?\*/|N?'(?:[^']|'')*'|\[(?:[^\]]|\]\])*\]|""[^""]*""|[@#\w.$]+|.", RegexOptions.Singleline);

        /// <summary>Splits a batch into statements, at semicolons and where a statement keyword
        /// starts a new one, as SQL Server reads "USE x ALTER DATABASE ... DROP DATABASE ...".</summary>
        public static List<string> Split(string sql)
        {
            List<string> statements = new List<string>();
            List<string> words = new List<string>();
            StringBuilder current = new StringBuilder();
            int depth = 0;
            MatchCollection tokens = TokenPattern.Matches(sql);
            for (int i = 0; i < tokens.Count; i++)
            {
                string token = tokens[i].Value;
                if (char.IsWhiteSpace(token[0]) || token.StartsWith("--") || token.StartsWith("/*"))
                {
                    current.Append(' ');
                    continue;
                }
                string first = words.Count > 0 ? words[0].ToUpperInvariant() : "", previous = words.Count > 0 ? words[words.Count - 1].ToUpperInvariant() : "";
                string upper = token.ToUpperInvariant();
                bool split = depth == 0 && words.Count > 0 && Starts.Contains(token) && previous != "ON"
                    && !(upper == "SET" && (first == "UPDATE" || first == "ALTER") && !words.Skip(1).Any(w => w.Equals("SET", StringComparison.OrdinalIgnoreCase)))
                    && !(upper == "SELECT" && (first == "INSERT" || first == "CREATE" || previous == "UNION" || previous == "ALL"))
                    && !(upper == "DROP" && (NextWord(tokens, i).ToUpperInvariant() == "COLUMN" || NextWord(tokens, i).ToUpperInvariant() == "CONSTRAINT"));
                if (token == ";" && depth == 0 || split)
                {
                    if (current.ToString().Trim() != "") statements.Add(current.ToString().Trim());
                    current.Clear();
                    words.Clear();
                    if (token == ";") continue;
                }
                if (token == "(") depth++;
                if (token == ")") depth--;
                words.Add(token);
                current.Append(token);
            }
            if (current.ToString().Trim() != "") statements.Add(current.ToString().Trim());
            return statements;
        }

        static string NextWord(MatchCollection tokens, int i)
        {
            for (i++; i < tokens.Count; i++)
                if (!char.IsWhiteSpace(tokens[i].Value[0])) return tokens[i].Value;
            return "";
        }

        static List<string> Words(string statement)
        {
            return TokenPattern.Matches(statement).Cast<Match>().Select(m => m.Value).Where(t => !char.IsWhiteSpace(t[0])).ToList();
        }

        static string Name(string token)
        {
            return token.StartsWith("[") ? token.Substring(1, token.Length - 2).Replace("]]", "]") : token.Trim('"');
        }

        static string Literal(string token)
        {
            return token.TrimStart('N', 'n').Trim('\'').Replace("''", "'");
        }

        public Result Execute(string statement, List<KeyValuePair<string, object>> parameters)
        {
            List<string> w = Words(statement);
            string verb = w[0].ToUpperInvariant(), noun = w.Count > 1 ? w[1].ToUpperInvariant() : "";
            Result result = new Result();
            if (verb == "USE")
            {
                if (!Use(Name(w[1]))) throw new SqlError(911, 16, "Database '" + Name(w[1]) + "' does not exist. Make sure that the name is entered correctly.");
            }
            else if (verb == "SET")
            {
                // Only FMTONLY and NO_BROWSETABLE are acted on here, and every other SET option is
                // accepted and ignored, where SQL Server applies it.
                if (noun == "FMTONLY") formatOnly = w[2].ToUpperInvariant() == "ON";
                if (noun == "NO_BROWSETABLE") browse = w[2].ToUpperInvariant() == "ON";
            }
            else if (noun == "DATABASE" && verb != "BACKUP" && verb != "RESTORE")
            {
                string name = Name(w[2]), file = DatabaseFile(name);
                // Of the checks below, a DROP is refused with 3702 only when the database is this
                // session's own current one, whereas SQL Server also refuses while another
                // connection uses it.
                if (verb == "CREATE")
                {
                    if (file != null) throw new SqlError(1801, 16, "Database '" + name + "' already exists. Choose a different database name.");
                    CreateDatabase(name);
                }
                else if (file == null && verb == "DROP")
                    throw new SqlError(3701, 11, "Cannot drop the database '" + name + "', because it does not exist or you do not have permission.");
                else if (file == null)
                    throw new SqlError(5011, 14, "User does not have permission to alter database '" + name + "', the database does not exist, or the database is not in a state that allows access checks.");
                else if (verb == "DROP" && name.Equals(Database, StringComparison.OrdinalIgnoreCase))
                    throw new SqlError(3702, 16, "Cannot drop database \"" + name + "\" because it is currently in use.");
                else if (verb == "DROP")
                    File.Delete(file);
                // ALTER DATABASE ... SET SINGLE_USER / MULTI_USER: each session holds its file only
                // while it works, so there is nothing to roll back or wait for.
            }
            else if (verb == "BACKUP" || verb == "RESTORE")
            {
                string name = Name(w[2]), file = DatabaseFile(name);
                int disk = w.FindIndex(t => t.ToUpperInvariant() == "DISK");
                string device = Literal(w[disk + 2]), path = MapPath(device);
                if (verb == "BACKUP" && file == null)
                    throw new SqlError(911, 16, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");
                if (verb == "BACKUP" ? !Directory.Exists(Path.GetDirectoryName(path)) : !File.Exists(path))
                    throw new SqlError(3201, 16, "Cannot open backup device '" + device + "'. Operating system error " + (verb == "BACKUP" ? "3(The system cannot find the path specified.)." : "2(The system cannot find the file specified.)."));
                if (verb == "BACKUP")
                    File.Copy(file, path, true);
                else
                {
                    if (file != null) File.Delete(file);   // sessions still holding the old file keep it until they reopen
                    File.Copy(path, file ?? Path.Combine(DataDir, name + ".sqlite"));
                }
            }
            else if (verb == "EXEC" || verb == "EXECUTE")
            {
                string procedure = Name(w[1].Split('.').Last());
                // Only sp_databases and sp_delete_database_backuphistory are known here, and any
                // other name, even a system procedure SQL Server has, gives 2812.
                if (procedure.Equals("sp_databases", StringComparison.OrdinalIgnoreCase))
                {
                    result.Columns = new List<Column> { new Column { Name = "DATABASE_NAME", Type = 's', Length = 256 }, new Column { Name = "DATABASE_SIZE", Type = 'i' }, new Column { Name = "REMARKS", Type = 's', Length = 508 } };
                    // Lists only the .sqlite files in the data folder, with DATABASE_SIZE as that
                    // file's length in KB, so the system databases SQL Server lists appear only
                    // when such a file exists.
                    foreach (string file in Directory.GetFiles(DataDir, "*.sqlite").OrderBy(f => f))
                        result.Rows.Add(new object[] { Path.GetFileNameWithoutExtension(file), (int)(new FileInfo(file).Length / 1024), null });
                    result.CurCmd = 0xC1;
                    result.Count = result.Rows.Count;
                }
                else if (!procedure.Equals("sp_delete_database_backuphistory", StringComparison.OrdinalIgnoreCase))   // no history is kept
                    throw new SqlError(2812, 16, "Could not find stored procedure '" + procedure + "'.");
            }
            else
                return Sqlite(statement, verb, parameters);
            return result;
        }

        Result Sqlite(string statement, string verb, List<KeyValuePair<string, object>> parameters)
        {
            if (connection == null) Use("master");
            string sql = TokenPattern.Replace(statement, m => m.Value.StartsWith("N'") || m.Value.StartsWith("n'") ? m.Value.Substring(1) : m.Value);
            sql = Regex.Replace(sql, @"(\[dbo\]|\bdbo)\.", "", RegexOptions.IgnoreCase);
            // IDENTITY seed and increment are dropped, so such a column counts from 1 by 1 here,
            // where SQL Server starts at the seed and steps by the increment.
            sql = Regex.Replace(sql, @"\b\w+(\([^)]*\))?\s+IDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?\s+(NOT\s+NULL\s+)?PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bGETDATE\(\)", "CURRENT_TIMESTAMP", RegexOptions.IgnoreCase);
            Result result = new Result();
            using (SqliteCommand command = new SqliteCommand(sql, connection))
            {
                if (parameters != null)
                    foreach (KeyValuePair<string, object> p in parameters)
                        command.Parameters.Add(new SqliteParameter(p.Key, ToSqlite(p.Value)));
                try
                {
                    if (verb == "SELECT")
                        return Select(command, statement, result);
                    if (formatOnly) return result;
                    int count = command.ExecuteNonQuery();
                    int index = Array.IndexOf(new[] { "INSERT", "DELETE", "UPDATE" }, verb);
                    if (index >= 0)
                    {
                        result.CurCmd = 0xC3 + index;
                        result.Count = count;
                    }
                    return result;
                }
                catch (SqliteException ex)
                {
                    throw Translate(ex, verb);
                }
            }
        }

        Result Select(SqliteCommand command, string statement, Result result)
        {
            Match from = Regex.Match(statement, @"\bFROM\s+(\[(?:[^\]]|\]\])*\]|\w+)\s*(WHERE\b|ORDER\b|$)", RegexOptions.IgnoreCase);
            Dictionary<string, object[]> info = new Dictionary<string, object[]>(StringComparer.OrdinalIgnoreCase);
            bool autoIncrement = false;
            if (from.Success)
            {
                result.TableName = Name(from.Groups[1].Value);
                using (SqliteCommand pragma = new SqliteCommand("PRAGMA table_info(\"" + result.TableName.Replace("\"", "\"\"") + "\")", connection))
                using (SqliteDataReader r = pragma.ExecuteReader())
                    while (r.Read()) info[r.GetString(1)] = new object[] { r.GetString(2), Convert.ToInt64(r.GetValue(3)) != 0, Convert.ToInt64(r.GetValue(5)) != 0 };
                using (SqliteCommand master = new SqliteCommand("SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @n", connection))
                {
                    master.Parameters.Add(new SqliteParameter("@n", result.TableName));
                    autoIncrement = Convert.ToString(master.ExecuteScalar()).IndexOf("AUTOINCREMENT", StringComparison.OrdinalIgnoreCase) >= 0;
                }
            }
            result.Browse = browse && info.Count > 0;
            using (SqliteDataReader reader = command.ExecuteReader())
            {
                result.Columns = new List<Column>();
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    Column c = new Column { Name = reader.GetName(i) };
                    object[] column;
                    string declared = reader.GetDataTypeName(i);
                    if (info.TryGetValue(c.Name, out column))
                    {
                        c.Table = result.TableName;
                        declared = (string)column[0];
                        c.Nullable = !(bool)column[1] && !(bool)column[2];
                        c.Key = (bool)column[2];
                        c.Identity = c.Key && autoIncrement && declared.ToUpperInvariant() == "INTEGER";
                    }
                    Declare(c, declared);
                    result.Columns.Add(c);
                }
                while (!formatOnly && reader.Read())
                {
                    object[] row = new object[reader.FieldCount];
                    for (int i = 0; i < row.Length; i++)
                    {
                        try { row[i] = reader.GetValue(i); }
                        catch (Exception) { row[i] = reader.GetString(i); }
                        if (row[i] is DBNull) row[i] = null;
                    }
                    result.Rows.Add(row);
                }
            }
            foreach (Column c in result.Columns.Where(c => c.Type == '\0'))   // expressions: by value
            {
                object value = result.Rows.Select(r => r[result.Columns.IndexOf(c)]).FirstOrDefault(v => v != null);
                // A column that is not a plain table column is typed by its first non-null value,
                // and one holding only nulls becomes nvarchar, unlike SQL Server, which types an
                // expression from the expression itself.
                c.Type = value is long ? 'i' : value is double ? 'f' : value is bool ? 'b' : value is DateTime ? 't' : value is decimal ? 'd' : 's';
            }
            result.CurCmd = 0xC1;
            result.Count = result.Rows.Count;
            return result;
        }

        /// <summary>The TDS type of a column from its declared T-SQL type.</summary>
        static void Declare(Column c, string declared)
        {
            Match m = Regex.Match(declared ?? "", @"^\s*(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+))?\s*\))?");
            string type = m.Groups[1].Value.ToLowerInvariant();
            // smallint and tinyint are sent as 4-byte ints, so a client reads Int32 where SQL
            // Server gives Int16 and Byte, and money with no precision given gets scale 0, so its
            // fractions are rounded away where SQL Server keeps four places.
            if (type == "int" || type == "integer" || type == "smallint" || type == "tinyint") c.Type = 'i';
            else if (type == "bigint") c.Type = 'l';
            else if (type == "bit") c.Type = 'b';
            else if (type == "real") c.Type = 'r';
            else if (type == "float" || type == "double") c.Type = 'f';
            else if (type == "datetime" || type == "smalldatetime" || type == "date" || type == "datetime2") c.Type = 't';
            else if (type == "decimal" || type == "numeric" || type == "money")
            {
                c.Type = 'd';
                if (m.Groups[2].Success) c.Precision = byte.Parse(m.Groups[2].Value);
                if (m.Groups[3].Success) c.Scale = byte.Parse(m.Groups[3].Value);
            }
            else if (type != "")
            {
                c.Type = 's';
                int length;
                // Lengths over 4000 and (max) keep the 8000-byte default, so nvarchar(max) goes as
                // a bounded nvarchar rather than as the PLP stream SQL Server uses.
                if (int.TryParse(m.Groups[2].Value, out length) && length <= 4000) c.Length = length * 2;
            }
        }

        static object ToSqlite(object value)
        {
            if (value is DateTime) return ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
            if (value is bool) return (bool)value ? 1L : 0L;
            if (value is decimal) return decimal.Truncate((decimal)value) == (decimal)value ? (object)(long)(decimal)value : (double)(decimal)value;
            if (value is float) return (double)(float)value;
            return value ?? DBNull.Value;
        }

        SqlError Translate(SqliteException ex, string verb)
        {
            string message = ex.Message;
            Match unique = Regex.Match(message, @"UNIQUE constraint failed: (\w+)\.");
            if (message.Contains("FOREIGN KEY constraint failed"))
                return new SqlError(547, 16, "The " + verb + " statement conflicted with a " + (verb == "DELETE" ? "REFERENCE" : "FOREIGN KEY") + " constraint. The statement has been terminated.");
            if (unique.Success)
            {
                bool index;
                using (SqliteCommand command = new SqliteCommand("SELECT COUNT(*) FROM sqlite_master WHERE type = 'index' AND tbl_name = @t AND sql LIKE 'CREATE UNIQUE INDEX%'", connection))
                {
                    command.Parameters.Add(new SqliteParameter("@t", unique.Groups[1].Value));
                    index = Convert.ToInt64(command.ExecuteScalar()) > 0;
                }
                return index ? new SqlError(2601, 14, "Cannot insert duplicate key row in object 'dbo." + unique.Groups[1].Value + "' with unique index.")
                             : new SqlError(2627, 14, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key in object 'dbo." + unique.Groups[1].Value + "'.");
            }
            if (message.Contains("NOT NULL constraint failed"))
                return new SqlError(515, 16, "Cannot insert the value NULL into a column that does not allow nulls. " + verb + " fails.");
            Match missing = Regex.Match(message, @"no such (table|column): ([\w.]+)");
            if (missing.Success)
                return missing.Groups[1].Value == "table" ? new SqlError(208, 16, "Invalid object name '" + missing.Groups[2].Value + "'.") : new SqlError(207, 16, "Invalid column name '" + missing.Groups[2].Value + "'.");
            Match exists = Regex.Match(message, @"table (\S+) already exists");
            if (exists.Success)
                return new SqlError(2714, 16, "There is already an object named '" + exists.Groups[1].Value + "' in the database.");
            if (message.Contains("syntax error"))
                return new SqlError(102, 15, "Incorrect syntax: " + message);
            // An SQLite error not matched above comes back as 50000 with SQLite's own text, not
            // under the number SQL Server would raise.
            return new SqlError(50000, 16, message);
        }
    }

    /// <summary>TDS TYPE_INFO and values: parameters read from RPC, columns and rows written.</summary>
    static class TypedValue
    {
        static readonly DateTime Epoch = new DateTime(1900, 1, 1);

        public static object Read(byte[] m, ref int pos)
        {
            byte type = m[pos++];
            int fixedLength = type == 0x30 || type == 0x32 ? 1 : type == 0x34 ? 2 : type == 0x38 || type == 0x3B ? 4 : type == 0x3E || type == 0x3D || type == 0x7F ? 8 : 0;
            int length;
            if (fixedLength > 0)
                length = fixedLength;
            else if (type == 0xE7 || type == 0xA7 || type == 0xEF || type == 0xAF || type == 0xA5 || type == 0xAD)
            {
                int max = m[pos] | m[pos + 1] << 8;
                pos += type == 0xA5 || type == 0xAD ? 2 : 7;
                if (max == 0xFFFF) return Plp(m, ref pos, type);
                length = m[pos] | m[pos + 1] << 8;
                pos += 2;
                if (length == 0xFFFF) return null;
                pos += length;
                return Text(m, pos - length, length, type);
            }
            else
            {
                pos += type == 0x6A || type == 0x6C ? 3 : type == 0x28 ? 0 : 1;   // max length, precision, scale
                length = m[pos++];
                if (length == 0) return null;
            }
            int at = pos;
            pos += length;
            switch (type)
            {
                case 0x32: case 0x68: return m[at] != 0;
                case 0x3B: return BitConverter.ToSingle(m, at);
                case 0x3E: return BitConverter.ToDouble(m, at);
                case 0x6D: return length == 4 ? (object)BitConverter.ToSingle(m, at) : BitConverter.ToDouble(m, at);
                case 0x3D: case 0x6F:
                    return length == 4 ? Epoch.AddDays(BitConverter.ToUInt16(m, at)).AddMinutes(BitConverter.ToUInt16(m, at + 2))
                                       : Epoch.AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) * 10 / 3.0));
                case 0x6A: case 0x6C:
                    byte scale = m[at - 2];
                    decimal magnitude = 0;
                    for (int i = length - 1; i > 0; i--) magnitude = magnitude * 256 + m[at + i];
                    return (m[at] == 1 ? 1 : -1) * magnitude / (decimal)Math.Pow(10, scale);
                default:
                    long value = 0;
                    for (int i = length - 1; i >= 0; i--) value = value << 8 | m[at + i];
                    return length == 1 ? value : length == 2 ? (short)value : length == 4 ? (long)(int)value : value;
            }
        }

        static object Plp(byte[] m, ref int pos, byte type)
        {
            if (BitConverter.ToUInt64(m, pos) == ulong.MaxValue) { pos += 8; return null; }
            pos += 8;
            MemoryStream bytes = new MemoryStream();
            for (int chunk; (chunk = BitConverter.ToInt32(m, pos)) != 0; pos += chunk)
            {
                pos += 4;
                bytes.Write(m, pos, chunk);
            }
            pos += 4;
            return Text(bytes.ToArray(), 0, (int)bytes.Length, type);
        }

        static object Text(byte[] m, int at, int length, byte type)
        {
            if (type == 0xA5 || type == 0xAD) return m.Skip(at).Take(length).ToArray();
            return (type == 0xE7 || type == 0xEF ? Encoding.Unicode : Encoding.GetEncoding(28591)).GetString(m, at, length);
        }

        /// <summary>NOT NULL columns of fixed size go as SQL Server sends them: INT4, INT8, BIT,
        /// FLT4, FLT8, DATETIME, with no length before their values.</summary>
        static bool Fixed(Column c)
        {
            return !c.Nullable && "ilbrft".IndexOf(c.Type) >= 0;
        }

        public static void WriteType(Stream s, Column c)
        {
            if (Fixed(c))
            {
                s.WriteByte((byte)(new byte[] { 0x38, 0x7F, 0x32, 0x3B, 0x3E, 0x3D })["ilbrft".IndexOf(c.Type)]);
                return;
            }
            switch (c.Type)
            {
                case 'i': s.Write(new byte[] { 0x26, 4 }, 0, 2); break;
                case 'l': s.Write(new byte[] { 0x26, 8 }, 0, 2); break;
                case 'b': s.Write(new byte[] { 0x68, 1 }, 0, 2); break;
                case 'r': s.Write(new byte[] { 0x6D, 4 }, 0, 2); break;
                case 'f': s.Write(new byte[] { 0x6D, 8 }, 0, 2); break;
                case 't': s.Write(new byte[] { 0x6F, 8 }, 0, 2); break;
                // Decimals always declare 17 bytes, the widest form, where SQL Server picks 5, 9,
                // 13 or 17 from the precision.
                case 'd': s.Write(new byte[] { 0x6A, 17, c.Precision, c.Scale }, 0, 4); break;
                // Every text type, varchar and char included, is sent as nvarchar with one fixed
                // collation, where SQL Server sends varchar columns as varchar with the column's
                // own collation.
                default: s.Write(new byte[] { 0xE7, (byte)c.Length, (byte)(c.Length >> 8), 0x09, 0x04, 0xD0, 0x00, 0x34 }, 0, 8); break;
            }
        }

        public static void WriteValue(Stream s, Column c, object v)
        {
            byte[] bytes;
            if (v == null)
            {
                if (c.Type == 's') s.Write(new byte[] { 0xFF, 0xFF }, 0, 2);
                else s.WriteByte(0);
                return;
            }
            CultureInfo inv = CultureInfo.InvariantCulture;
            switch (c.Type)
            {
                case 'i': bytes = BitConverter.GetBytes(Convert.ToInt32(v, inv)); break;
                case 'l': bytes = BitConverter.GetBytes(Convert.ToInt64(v, inv)); break;
                case 'b': bytes = new[] { (byte)(Convert.ToBoolean(v is string ? (object)(v.ToString() != "0" && v.ToString().ToLowerInvariant() != "false") : v, inv) ? 1 : 0) }; break;
                case 'r': bytes = BitConverter.GetBytes(Convert.ToSingle(v, inv)); break;
                case 'f': bytes = BitConverter.GetBytes(Convert.ToDouble(v, inv)); break;
                case 't':
                    DateTime d = v is DateTime ? (DateTime)v : DateTime.Parse(v.ToString(), inv);
                    bytes = BitConverter.GetBytes((int)(d.Date - Epoch).TotalDays).Concat(BitConverter.GetBytes((uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 3 / 10))).ToArray();
                    break;
                case 'd':
                    decimal value = Math.Round(Convert.ToDecimal(v, inv), c.Scale);
                    int[] bits = decimal.GetBits(decimal.Truncate(Math.Abs(value) * (decimal)Math.Pow(10, c.Scale)));
                    bytes = new byte[] { (byte)(value < 0 ? 0 : 1) }.Concat(BitConverter.GetBytes(bits[0])).Concat(BitConverter.GetBytes(bits[1])).Concat(BitConverter.GetBytes(bits[2])).Concat(new byte[4]).ToArray();
                    break;
                default:
                    bytes = Encoding.Unicode.GetBytes(Convert.ToString(v, inv));
                    s.WriteByte((byte)bytes.Length);
                    s.WriteByte((byte)(bytes.Length >> 8));
                    s.Write(bytes, 0, bytes.Length);
                    return;
            }
            if (!Fixed(c)) s.WriteByte((byte)bytes.Length);
            s.Write(bytes, 0, bytes.Length);
        }
    }
}
