// Stands in for SQL Server's T-SQL dialect: splits a batch into statements (IF/ELSE, BEGIN/END) and rewrites what
// the suite sends into MariaDB SQL. MariaDB runs with sql_mode=MSSQL, which already takes [bracketed] and "quoted"
// names and || as concatenation. Compact regex and token rewrites, no full parser; string literals are masked first.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace SqlServerStandIn
{
    // A batch with its literals masked as \x01n\x02 and comments removed, cut into tokens with their parenthesis depth.
    public class Batch
    {
        static readonly HashSet<string> Starts = new HashSet<string> { "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP",
            "IF", "ELSE", "BEGIN", "END", "SET", "DECLARE", "EXEC", "EXECUTE", "PRINT", "RETURN", "TRUNCATE", "COMMIT", "ROLLBACK", "USE" };
        readonly List<string> _literals = new List<string>();
        readonly List<(int Pos, string Word, int Depth)> _tokens = new List<(int, string, int)>();
        public readonly string Text;
        public int Count => _tokens.Count;

        public Batch(string sql)
        {
            Text = Regex.Replace(sql, @"(?<!\w)N'(?:[^']|'')*'|'(?:[^']|'')*'|--[^\r\n]*|/\*[\s\S]*?\*/", m =>
            {
                if (m.Value[0] == '-' || m.Value[0] == '/') return " ";
                _literals.Add(m.Value);
                return "\x01" + (_literals.Count - 1) + "\x02";
            });
            int depth = 0;
            foreach (Match m in Regex.Matches(Text, @"\[[^\]]*\]|""[^""]*""|\x01\d+\x02|[A-Za-z_@#][\w@#$]*|[();]"))
            {
                if (m.Value == ")") depth--;
                _tokens.Add((m.Index, char.IsLetter(m.Value[0]) || "();".Contains(m.Value[0]) ? m.Value.ToUpperInvariant() : "", depth));
                if (m.Value == "(") depth++;
            }
        }

        public string Unmask(string s) => Regex.Replace(s, @"\x01(\d+)\x02", m => _literals[int.Parse(m.Groups[1].Value)]);
        public string Word(int i) => i < _tokens.Count && _tokens[i].Depth == 0 ? _tokens[i].Word : "";
        int Pos(int i) => i < _tokens.Count ? _tokens[i].Pos : Text.Length;
        public string Slice(int from, int to) => Text.Substring(Pos(from), Pos(to) - Pos(from));
        public bool IsTran(int i) => Word(i) == "TRAN" || Word(i) == "TRANSACTION";

        // Index of the token after a statement: a ';', END, ELSE, or the first word of the next statement.
        public int StatementEnd(int i, int end)
        {
            string kind = Word(i), prev = kind;
            for (int j = i + 1, cases = 0; j < end; j++)
            {
                var w = Word(j);
                if (w == ";") return j;
                if (w == "CASE") cases++;
                else if (w == "END" || w == "ELSE") { if (cases == 0) return j; if (w == "END") cases--; }
                else if (Starts.Contains(w)
                    && !(w == "SELECT" && (kind == "INSERT" || kind == "CREATE" || prev == "UNION" || prev == "ALL" || prev == "EXCEPT" || prev == "INTERSECT"))
                    && !(w == "SET" && kind == "UPDATE") && !(kind == "ALTER" && (w == "DROP" || w == "ALTER")) && !((w == "UPDATE" || w == "DELETE") && prev == "ON") && !(w == "IF" && prev == "TABLE"))
                    return j;
                if (_tokens[j].Depth == 0) prev = w;
            }
            return end;
        }

        public int MatchingEnd(int i) // of a BEGIN
        {
            for (int j = i + 1, level = 0; j < _tokens.Count; j++)
            {
                var w = Word(j);
                if (w == "CASE" || w == "BEGIN" && !IsTran(j + 1)) level++;
                else if (w == "END" && level-- == 0) return j;
            }
            throw new Exception("BEGIN without END");
        }

        int BranchEnd(int i, int end)
        {
            while (Word(i) == ";") i++;
            return Word(i) == "BEGIN" && !IsTran(i + 1) ? MatchingEnd(i) + 1 : Word(i) == "IF" ? ParseIf(i, end).Next : StatementEnd(i, end);
        }

        public (int Then, int ThenEnd, int Else, int ElseEnd, int Next) ParseIf(int i, int end)
        {
            int then = i + 1;
            while (then < end && !(Starts.Contains(Word(then)))) then++;
            int thenEnd = BranchEnd(then, end), k = thenEnd;
            while (Word(k) == ";") k++;
            if (Word(k) != "ELSE") return (then, thenEnd, -1, -1, thenEnd);
            int elseEnd = BranchEnd(k + 1, end);
            return (then, thenEnd, k + 1, elseEnd, elseEnd);
        }
    }

    public static class Translator
    {
        const RegexOptions I = RegexOptions.IgnoreCase;
        static string R(string s, string pattern, string replacement) => Regex.Replace(s, pattern, replacement, I);
        static readonly HashSet<string> StringFunctions = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            { "LEFT", "RIGHT", "SUBSTRING", "LTRIM", "RTRIM", "UPPER", "LOWER", "REPLACE", "CONVERT", "CAST", "DATE_FORMAT", "CONCAT" };

        // One statement, literals masked.
        public static string Translate(string s)
        {
            var first = Regex.Match(s, @"^\s*(\w*)").Groups[1].Value.ToUpperInvariant();
            if (first == "BEGIN") return "START TRANSACTION";
            // Only the keyword survives, so a transaction or savepoint name after it is dropped:
            // ROLLBACK TRANSACTION with a savepoint name undoes the whole transaction here, while
            // SQL Server rolls back only to that savepoint.
            if (first == "COMMIT" || first == "ROLLBACK") return first;
            s = R(s, @"(\[dbo\]|\bdbo)\.", "");
            s = R(s, @"\bWITH\s*\(\s*(PAD_INDEX|STATISTICS_NORECOMPUTE|IGNORE_DUP_KEY|ALLOW_\w+|FILLFACTOR|DATA_COMPRESSION|NOLOCK|ROWLOCK|UPDLOCK|HOLDLOCK|READPAST)\b[^()]*\)", "");
            s = R(s, @"(?<![\[\w""@])\b(IGNORE|INTERVAL)\b(?![\]""])", "[$1]"); // column names that MariaDB reserves
            if (first == "CREATE" || first == "ALTER")
            {
                s = R(s, @"\b(NON)?CLUSTERED\b|\b(TEXTIMAGE_ON|ON)\s+\[PRIMARY\]|\bCONSTRAINT\s+\S+\s+(?=DEFAULT\b)", "");
                s = Regex.Replace(s, @"(?<=[\w\]""]\s+)(?<!\b(?:ADD|TABLE|COLUMN|CONSTRAINT|KEY|NOT)\s+)\[?\b(\w+)\]?(?:\s*\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?", ColumnType, I);
            }
            if (first == "DELETE") s = R(s, @"^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ");
            s = R(s, @"\bGETDATE\s*\(\s*\)", "NOW(3)");
            s = R(s, @"\bNEWID\s*\(\s*\)", "UUID()");
            s = R(s, @"\bISNULL\s*\(", "IFNULL(");
            s = R(s, @"@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)", "LAST_INSERT_ID()");
            s = R(s, @"\bOFFSET\s+(\S+)\s+ROWS?\s+FETCH\s+(?:NEXT|FIRST)\s+(\S+)\s+ROWS?\s+ONLY\b", "LIMIT $2 OFFSET $1");
            s = R(s, @"\binformation_schema\.(tables|columns)\b", "(SELECT * FROM information_schema.$1 WHERE table_schema = DATABASE()) AS $1");
            s = R(s, @"\bsysobjects\b", "(SELECT table_name AS name, CASE table_type WHEN 'VIEW' THEN 'V' ELSE 'U' END AS xtype FROM information_schema.tables WHERE table_schema = DATABASE()) AS sysobjects");
            s = R(s, @"\bsys\.columns\b", "(SELECT column_name AS name, table_name AS object_id FROM information_schema.columns WHERE table_schema = DATABASE()) AS sys_columns");
            s = R(s, @"\bOBJECT_ID\s*\(([^()]*)\)", "(SELECT table_name FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name = $1)");
            return Top(Convert(Concatenation(s)));
        }

        static string ColumnType(Match m)
        {
            string name = m.Groups[1].Value.ToLowerInvariant(), a = m.Groups[2].Value, n = a == "" ? "1" : a;
            bool max = a.Equals("max", StringComparison.OrdinalIgnoreCase), wide = !max && int.TryParse(n, out var len) && len > 255;
            switch (name)
            {
                case "uniqueidentifier": return "CHAR(36)";
                case "nvarchar": case "varchar": return max ? "LONGTEXT" : wide ? "MEDIUMTEXT" : $"VARCHAR({n})";
                case "nchar": case "char": return $"CHAR({n})";
                case "ntext": case "text": return "LONGTEXT";
                case "image": return "LONGBLOB";
                case "varbinary": return max || wide ? "LONGBLOB" : $"VARBINARY({n})";
                case "binary": return $"BINARY({n})";
                // BIT becomes TINYINT(1), so a value such as 5 is stored as 5 here, while SQL
                // Server stores any nonzero value in a bit column as 1.
                case "bit": return "TINYINT(1)";
                case "tinyint": return "TINYINT UNSIGNED";
                case "smallint": case "int": case "bigint": case "date": return name.ToUpperInvariant();
                case "datetime": return "DATETIME(3)";
                // DATETIMEOFFSET keeps no time zone offset here, unlike SQL Server, which stores
                // the offset with the value. Both types keep six fractional digits, while SQL
                // Server keeps seven by default, so the last 100-nanosecond digit is lost.
                case "datetime2": case "datetimeoffset": return "DATETIME(6)";
                case "smalldatetime": return "DATETIME";
                case "time": return "TIME(6)";
                case "money": return "DECIMAL(19,4)";
                case "smallmoney": return "DECIMAL(10,4)";
                // Any length given to FLOAT is ignored and the type always becomes DOUBLE, while
                // SQL Server stores FLOAT(24) and below as 4-byte REAL.
                case "float": return "DOUBLE";
                case "real": return "FLOAT";
                case "decimal": case "numeric": return $"DECIMAL({(a == "" ? "18" : a)},{(m.Groups[3].Success ? m.Groups[3].Value : "0")})";
                case "identity": return "AUTO_INCREMENT";
                default: return m.Value;
            }
        }

        static int Close(string s, int open)
        {
            for (int i = open, depth = 0; i < s.Length; i++)
                if (s[i] == '(') depth++;
                else if (s[i] == ')' && --depth == 0) return i;
            return -1;
        }

        static List<string> Arguments(string s)
        {
            var list = new List<string>();
            int depth = 0, start = 0;
            for (int i = 0; i < s.Length; i++)
                if (s[i] == '(') depth++;
                else if (s[i] == ')') depth--;
                else if (s[i] == ',' && depth == 0) { list.Add(s.Substring(start, i - start)); start = i + 1; }
            list.Add(s.Substring(start));
            return list;
        }

        // CONVERT(VARCHAR, x, 120) -> DATE_FORMAT(x, ...); CONVERT(VARCHAR, x) -> CAST(x AS CHAR). Innermost first.
        static string Convert(string s)
        {
            foreach (var m in Regex.Matches(s, @"\bCONVERT\s*\(", I).Cast<Match>().Reverse())
            {
                int open = m.Index + m.Length - 1, close = Close(s, open);
                var args = Arguments(s.Substring(open + 1, close - open - 1));
                if (args.Count < 2 || !Regex.IsMatch(args[0], @"^\s*\[?N?(VAR)?CHAR\b", I)) continue;
                // Only style 120 is honoured, as yyyy-mm-dd hh:mi:ss in 24-hour time, as in SQL
                // Server. Any other style, such as 101 (mm/dd/yyyy) in SQL Server, falls to a
                // plain CAST here, and its format is ignored. The VARCHAR length in the first
                // argument is also dropped, so nothing is cut: SQL Server truncates to that
                // length, or to 30 characters when none is given.
                var rep = args.Count > 2 && args[2].Trim() == "120" ? $"DATE_FORMAT({args[1]}, '%Y-%m-%d %H:%i:%s')" : $"CAST({args[1]} AS CHAR)";
                s = s.Substring(0, m.Index) + rep + s.Substring(close + 1);
            }
            return s;
        }

        // TOP n / TOP(n) / TOP (@p) -> LIMIT at the end of that SELECT; inside IN (...) the SELECT is wrapped in a
        // derived table, since MariaDB takes no LIMIT in an IN subquery.
        static string Top(string s)
        {
            var rx = new Regex(@"\bSELECT(\s+DISTINCT)?\s+TOP\s*(?:\(\s*([^()]+?)\s*\)|(\d+))", I);
            for (var m = rx.Match(s); m.Success; m = rx.Match(s))
            {
                int e = m.Index + m.Length;
                for (int depth = 0; e < s.Length && !(depth == 0 && (s[e] == ')' || s[e] == ';')); e++)
                    depth += s[e] == '(' ? 1 : s[e] == ')' ? -1 : 0;
                var select = "SELECT" + m.Groups[1].Value + s.Substring(m.Index + m.Length, e - m.Index - m.Length).TrimEnd()
                    + " LIMIT " + (m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value);
                if (Regex.IsMatch(s.Substring(0, m.Index), @"\bIN\s*\(\s*$", I)) select = $"SELECT * FROM ({select}) AS top{m.Index}";
                s = s.Substring(0, m.Index) + select + " " + s.Substring(e);
            }
            return s;
        }

        // String + becomes ||: a chain of + at one level is a concatenation when one of its operands is a literal,
        // a string function or a parenthesised concatenation.
        static string Concatenation(string s)
        {
            if (s.IndexOf('+') < 0) return s;
            var t = Regex.Matches(s, @"\x01\d+\x02|\[[^\]]*\]|""[^""]*""|[\w@#$.]+|\S").Cast<Match>().ToList();
            int n = t.Count;
            var pair = new int[n];
            var depth = new int[n];
            var open = new Stack<int>();
            for (int i = 0, d = 0; i < n; i++)
            {
                if (t[i].Value == ")") { d--; if (open.Count > 0) { pair[i] = open.Pop(); pair[pair[i]] = i; } }
                depth[i] = d;
                if (t[i].Value == "(") { d++; open.Push(i); }
            }
            bool Operand(int i) => t[i].Value == ")" || t[i].Value[0] == '\x01' || t[i].Value[0] == '[' || t[i].Value[0] == '"' || Regex.IsMatch(t[i].Value, @"^[\w@#$.]+$");
            int Start(int i) => t[i].Value != ")" ? i : pair[i] > 0 && Regex.IsMatch(t[pair[i] - 1].Value, @"^\w+$") ? pair[i] - 1 : pair[i];
            int End(int i) => t[i].Value == "(" ? pair[i] : i + 1 < n && t[i + 1].Value == "(" ? pair[i + 1] : i;
            var plus = Enumerable.Range(1, Math.Max(0, n - 2)).Where(i => t[i].Value == "+" && Operand(i - 1)).ToList();
            var concat = new bool[n];
            bool Stringy(int a, int b)
            {
                if (a == b) return t[a].Value[0] == '\x01';
                if (t[a].Value == "(") return plus.Any(p => p > a && p < b && depth[p] == depth[a] + 1 && concat[p]) || Stringy(a + 1, End(a + 1)) && End(a + 1) == b - 1;
                return StringFunctions.Contains(t[a].Value) && (t[a].Value.ToUpperInvariant() != "CAST" || Regex.IsMatch(s.Substring(t[a].Index, t[b].Index - t[a].Index), @"\bAS\s+N?(VAR)?CHAR\b", I));
            }
            var chains = new List<List<int>>();
            foreach (var p in plus)
                if (chains.Count > 0 && depth[chains.Last().Last()] == depth[p] && End(chains.Last().Last() + 1) == p - 1) chains.Last().Add(p);
                else chains.Add(new List<int> { p });
            for (var changed = true; changed;)
            {
                changed = false;
                foreach (var c in chains.Where(c => !concat[c[0]] && c.Any(p => Stringy(Start(p - 1), p - 1) || Stringy(p + 1, End(p + 1)))))
                {
                    c.ForEach(p => concat[p] = true);
                    changed = true;
                }
            }
            foreach (var p in plus.Where(p => concat[p]).Reverse()) s = s.Substring(0, t[p].Index) + "||" + s.Substring(t[p].Index + 1);
            return s;
        }
    }
}
