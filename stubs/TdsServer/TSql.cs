// T-SQL tokenizer, statement splitter (incl. IF/BEGIN/END/ELSE) and the rewrites to
// PostgreSQL that the product's SQL needs.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TdsServer
{
    enum TK { Ws, Comment, Str, Ident, QIdent, Num, Var, Op, LParen, RParen, Comma, Semi, Dot, Raw }

    class Token
    {
        public TK K; public string T; public bool N; // N: N'...' literal
        public Token(TK k, string t) { K = k; T = t; }
        public string U => T.ToUpperInvariant();
        public bool Is(string word) => (K == TK.Ident) && string.Equals(T, word, StringComparison.OrdinalIgnoreCase);
        public bool Trivia => K == TK.Ws || K == TK.Comment;
        public override string ToString() => T;
        /// <summary>Text for an identifier token: bracket/quote contents unwrapped.</summary>
        public string Name => K == TK.QIdent ? T.Substring(1, T.Length - 2).Replace("]]", "]").Replace("\"\"", "\"") : T;
    }

    abstract class Stmt { }
    class SimpleStmt : Stmt { public List<Token> Toks; public string Text => string.Concat(Toks.Select(t => t.T)); }
    class IfStmt : Stmt { public List<Token> Cond; public List<Stmt> Then, Else; }
    class BlockStmt : Stmt { public List<Stmt> Body; }

    static class TSql
    {
        public static List<Token> Tokenize(string s)
        {
            var r = new List<Token>();
            int i = 0, n = s.Length;
            while (i < n)
            {
                char c = s[i]; int st = i;
                if (char.IsWhiteSpace(c)) { while (i < n && char.IsWhiteSpace(s[i])) i++; r.Add(new Token(TK.Ws, s.Substring(st, i - st))); }
                else if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; r.Add(new Token(TK.Comment, s.Substring(st, i - st))); }
                else if (c == '/' && i + 1 < n && s[i + 1] == '*')
                {
                    int e = s.IndexOf("*/", i + 2, StringComparison.Ordinal); i = e < 0 ? n : e + 2;
                    r.Add(new Token(TK.Comment, s.Substring(st, i - st)));
                }
                else if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\''))
                {
                    bool nPrefix = c != '\''; if (nPrefix) i++;
                    int b = i; i++;
                    while (i < n) { if (s[i] == '\'') { if (i + 1 < n && s[i + 1] == '\'') { i += 2; continue; } i++; break; } i++; }
                    r.Add(new Token(TK.Str, s.Substring(b, i - b)) { N = nPrefix });
                }
                else if (c == '[')
                {
                    i++;
                    while (i < n) { if (s[i] == ']') { if (i + 1 < n && s[i + 1] == ']') { i += 2; continue; } i++; break; } i++; }
                    r.Add(new Token(TK.QIdent, s.Substring(st, i - st)));
                }
                else if (c == '"')
                {
                    i++;
                    while (i < n) { if (s[i] == '"') { if (i + 1 < n && s[i + 1] == '"') { i += 2; continue; } i++; break; } i++; }
                    r.Add(new Token(TK.QIdent, s.Substring(st, i - st)));
                }
                else if (c == '@')
                {
                    i++; while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                    r.Add(new Token(TK.Var, s.Substring(st, i - st)));
                }
                else if (char.IsLetter(c) || c == '_' || c == '#')
                {
                    while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '#' || s[i] == '$' || s[i] == '@')) i++;
                    r.Add(new Token(TK.Ident, s.Substring(st, i - st)));
                }
                else if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
                {
                    if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X'))
                    { i += 2; while (i < n && Uri.IsHexDigit(s[i])) i++; }
                    else
                    {
                        while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                        if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || ((s[i + 1] == '-' || s[i + 1] == '+') && i + 2 < n && char.IsDigit(s[i + 2]))))
                        { i += 2; while (i < n && char.IsDigit(s[i])) i++; }
                    }
                    r.Add(new Token(TK.Num, s.Substring(st, i - st)));
                }
                else if (c == '(') { i++; r.Add(new Token(TK.LParen, "(")); }
                else if (c == ')') { i++; r.Add(new Token(TK.RParen, ")")); }
                else if (c == ',') { i++; r.Add(new Token(TK.Comma, ",")); }
                else if (c == ';') { i++; r.Add(new Token(TK.Semi, ";")); }
                else if (c == '.') { i++; r.Add(new Token(TK.Dot, ".")); }
                else
                {
                    string two = i + 1 < n ? s.Substring(i, 2) : "";
                    int sp = i + 1; while (sp < n && (s[sp] == ' ' || s[sp] == '\t')) sp++;
                    if (two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "||" || two == "::") { i += 2; r.Add(new Token(TK.Op, two)); }
                    // T-SQL takes a comparison written with blanks inside ("< =", "> =", "! =", "< >")
                    else if ((c == '<' || c == '>' || c == '!') && sp < n && (s[sp] == '=' || (c == '<' && s[sp] == '>')))
                    { r.Add(new Token(TK.Op, c.ToString() + s[sp])); i = sp + 1; }
                    else { i++; r.Add(new Token(TK.Op, c.ToString())); }
                }
            }
            return r;
        }

        // ---------------------------------------------------------------- splitting

        static readonly HashSet<string> StmtStart = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "SELECT", "INSERT", "UPDATE", "DELETE", "IF", "SET", "DECLARE", "BEGIN", "END", "ELSE", "EXEC", "EXECUTE",
          "CREATE", "DROP", "ALTER", "TRUNCATE", "PRINT", "RETURN", "COMMIT", "ROLLBACK", "WHILE", "MERGE", "SAVE", "USE" };

        /// <summary>Debug aid: the PostgreSQL statements a T-SQL batch becomes.</summary>
        public static string Explain(List<Stmt> stmts, string indent = "")
        {
            var sb = new StringBuilder();
            foreach (var s in stmts)
            {
                if (s is SimpleStmt ss) sb.Append(indent).Append(Rewrite(ss.Toks)).Append(";\n");
                else if (s is BlockStmt b) sb.Append(Explain(b.Body, indent));
                else if (s is IfStmt i)
                {
                    sb.Append(indent).Append("IF ").Append(Rewrite(i.Cond)).Append(" THEN\n").Append(Explain(i.Then, indent + "    "));
                    if (i.Else != null) sb.Append(indent).Append("ELSE\n").Append(Explain(i.Else, indent + "    "));
                    sb.Append(indent).Append("END IF\n");
                }
            }
            return sb.ToString();
        }

        public static List<Stmt> Parse(string sql)
        {
            var toks = Tokenize(sql);
            int i = 0;
            return ParseList(toks, ref i, false);
        }

        static void SkipTrivia(List<Token> t, ref int i, bool semis = true)
        {
            while (i < t.Count && (t[i].Trivia || (semis && t[i].K == TK.Semi))) i++;
        }

        static int NextSig(List<Token> t, int i) { i++; while (i < t.Count && t[i].Trivia) i++; return i; }

        static bool IsBeginBlock(List<Token> t, int i)
        {
            if (!t[i].Is("BEGIN")) return false;
            int j = NextSig(t, i);
            return !(j < t.Count && (t[j].Is("TRAN") || t[j].Is("TRANSACTION") || t[j].Is("DISTRIBUTED")));
        }

        static List<Stmt> ParseList(List<Token> t, ref int i, bool untilEnd)
        {
            var list = new List<Stmt>();
            while (true)
            {
                SkipTrivia(t, ref i);
                if (i >= t.Count) break;
                if (untilEnd && t[i].Is("END")) { i++; break; }
                int before = i;
                var s = ParseOne(t, ref i);
                if (s != null) list.Add(s);
                if (i == before) i++; // safety: always advance
            }
            return list;
        }

        static Stmt ParseOne(List<Token> t, ref int i)
        {
            SkipTrivia(t, ref i);
            if (i >= t.Count) return null;
            if (t[i].Is("IF"))
            {
                i++;
                var cond = new List<Token>();
                int depth = 0;
                while (i < t.Count)
                {
                    var k = t[i];
                    if (k.K == TK.LParen) depth++;
                    else if (k.K == TK.RParen) depth--;
                    else if (depth == 0 && k.K == TK.Ident && StmtStart.Contains(k.T)) break;
                    cond.Add(k); i++;
                }
                var st = new IfStmt { Cond = cond };
                st.Then = ParseBranch(t, ref i);
                int j = i; SkipTrivia(t, ref j);
                if (j < t.Count && t[j].Is("ELSE")) { i = j + 1; st.Else = ParseBranch(t, ref i); }
                return st;
            }
            if (IsBeginBlock(t, i)) { i++; return new BlockStmt { Body = ParseList(t, ref i, true) }; }
            return ParseSimple(t, ref i);
        }

        static List<Stmt> ParseBranch(List<Token> t, ref int i)
        {
            SkipTrivia(t, ref i);
            if (i < t.Count && IsBeginBlock(t, i)) { i++; return ParseList(t, ref i, true); }
            var s = ParseOne(t, ref i);
            return s == null ? new List<Stmt>() : new List<Stmt> { s };
        }

        static SimpleStmt ParseSimple(List<Token> t, ref int i)
        {
            var toks = new List<Token>();
            int depth = 0, caseDepth = 0;
            string first = t[i].U;
            bool ddl = first == "CREATE" || first == "ALTER" || first == "DROP";
            bool sawValuesOrSelect = false, sawSet = false;
            Token prevSig = null;
            while (i < t.Count)
            {
                var k = t[i];
                if (k.K == TK.LParen) depth++;
                else if (k.K == TK.RParen) depth--;
                else if (k.K == TK.Semi && depth <= 0) { i++; break; }
                else if (k.K == TK.Ident && depth <= 0 && toks.Count > 0)
                {
                    string u = k.U;
                    if (u == "CASE") caseDepth++;
                    else if (u == "END") { if (caseDepth > 0) caseDepth--; else break; }
                    else if (u == "ELSE") { if (caseDepth == 0) break; }
                    else if (!ddl && StmtStart.Contains(u))
                    {
                        string pu = prevSig?.U ?? "";
                        bool cont =
                            (u == "SELECT" && (first == "INSERT" && !sawValuesOrSelect || pu == "UNION" || pu == "ALL" || pu == "EXCEPT" || pu == "INTERSECT" || pu == "AS" || first == "WITH")) ||
                            (u == "SET" && first == "UPDATE" && !sawSet) ||
                            (u == "UPDATE" && pu == "FOR") ||
                            (u == "EXEC" || u == "EXECUTE") && first == "INSERT";
                        if (!cont) break;
                        if (u == "SELECT") sawValuesOrSelect = true;
                        if (u == "SET") sawSet = true;
                    }
                    else if (u == "VALUES") sawValuesOrSelect = true;
                }
                if (k.K == TK.Ident && depth > 0) { if (k.Is("CASE")) caseDepth++; else if (k.Is("END") && caseDepth > 0) caseDepth--; }
                toks.Add(k);
                if (!k.Trivia) prevSig = k;
                i++;
            }
            return toks.Count == 0 ? null : new SimpleStmt { Toks = toks };
        }

        // ---------------------------------------------------------------- rewriting

        static readonly HashSet<string> PgReserved = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "all","analyse","analyze","and","any","array","as","asc","asymmetric","both","case","cast","check","collate","column",
          "constraint","create","current_catalog","current_date","current_role","current_time","current_timestamp","current_user",
          "default","deferrable","desc","distinct","do","else","end","except","false","fetch","for","foreign","from","grant",
          "group","having","in","initially","intersect","into","lateral","leading","limit","localtime","localtimestamp","not",
          "null","offset","on","only","or","order","placing","primary","references","returning","select","session_user","some",
          "symmetric","table","then","to","trailing","true","union","unique","user","using","variadic","when","where","window",
          "with","authorization","binary","collation","concurrently","cross","current_schema","freeze","full","ilike","inner",
          "is","isnull","join","left","like","natural","notnull","outer","overlaps","right","similar","tablesample","verbose" };

        static readonly HashSet<string> Hints = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "NOLOCK","READUNCOMMITTED","READCOMMITTED","ROWLOCK","UPDLOCK","HOLDLOCK","READPAST","XLOCK","PAGLOCK","TABLOCK","TABLOCKX","NOWAIT","SERIALIZABLE","REPEATABLEREAD" };

        static readonly HashSet<string> DateFuncs = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "DATEADD", "DATEDIFF", "DATEPART", "DATENAME" };

        static bool IsSimpleName(string s) =>
            s.Length > 0 && (char.IsLetter(s[0]) || s[0] == '_') && s.All(ch => char.IsLetterOrDigit(ch) || ch == '_');

        /// <summary>Map a T-SQL type (tokens) to a PostgreSQL type name.</summary>
        public static string MapType(string name, string args)
        {
            string n = name.ToLowerInvariant();
            bool max = args != null && args.Trim().Equals("max", StringComparison.OrdinalIgnoreCase);
            switch (n)
            {
                case "datetime": case "smalldatetime": case "datetime2": return "timestamp";
                case "datetimeoffset": return "timestamptz";
                case "date": return "date";
                case "time": return "time";
                // A length-less nvarchar, varchar or sysname becomes unbounded varchar here,
                // unlike SQL Server, where a missing length means 1 in a declaration and 30 in
                // CAST or CONVERT. Its text is therefore never cut short after the mapping.
                case "nvarchar": case "varchar": case "sysname": return max || args == null ? "varchar" : "varchar(" + args + ")";
                case "nchar": case "char": return args == null ? "char(1)" : "char(" + args + ")";
                case "ntext": case "text": return "text";
                case "tinyint": return "smallint";
                case "bit": return "boolean";
                case "float": return "double precision";
                case "money": case "smallmoney": return "numeric(19,4)";
                case "uniqueidentifier": return "uuid";
                case "varbinary": case "binary": case "image": case "rowversion": case "timestamp": return "bytea";
                default: return args == null ? n : n + "(" + args + ")";
            }
        }

        static bool IsDateType(string pg) => pg == "timestamp" || pg == "date" || pg == "timestamptz";
        static bool IsStringType(string pg) => pg.StartsWith("varchar") || pg.StartsWith("char") || pg == "text";

        /// <summary>Rewrite one T-SQL statement (token list) into PostgreSQL text.</summary>
        public static string Rewrite(List<Token> input)
        {
            var t = input.Where(k => k.K != TK.Comment).ToList();
            var o = new List<Token>();
            // Pass 1: identifiers, literals, three-part names, hints, simple function renames.
            bool inCondition = false; // after WHERE/ON/HAVING/WHEN, until a SET
            for (int i = 0; i < t.Count; i++)
            {
                var k = t[i];
                if (k.Is("WHERE") || k.Is("ON") || k.Is("HAVING") || k.Is("WHEN")) inCondition = true;
                else if (k.Is("SET")) inCondition = false;
                // A linked server is this database: OPENQUERY(srv, 'sql') -> (sql) AS openquery, run here
                // (EXEC proc args -> SELECT * FROM proc(args)); srv.db.dbo.t -> dbo.t.
                if (k.Is("OPENQUERY") && NextIs(t, i, TK.LParen))
                {
                    int lp = NextSigIn(t, i), e = MatchParen(t, lp);
                    var args = SplitArgs(t, lp + 1, e);
                    var lit = args.Count == 2 ? args[1].FirstOrDefault(x => x.K == TK.Str) : null;
                    if (lit != null)
                    {
                        var inner = Tokenize(lit.T.Substring(1, lit.T.Length - 2).Replace("''", "'"));
                        var sig = inner.Where(x => !x.Trivia).ToList();
                        if (sig.Count > 0 && (sig[0].Is("EXEC") || sig[0].Is("EXECUTE")))
                        {
                            int p = 1; string name = "";
                            while (p < sig.Count && (sig[p].K == TK.Ident || sig[p].K == TK.QIdent || sig[p].K == TK.Dot)) name += sig[p++].Name;
                            var call = Tokenize("SELECT * FROM " + name + "(");
                            if (p < sig.Count) call.AddRange(inner.SkipWhile(x => x != sig[p]));
                            call.Add(new Token(TK.RParen, ")"));
                            inner = call;
                        }
                        o.Add(new Token(TK.Raw, "(" + Rewrite(inner) + ") AS openquery"));
                        i = e; continue;
                    }
                }
                if (k.K == TK.Ident || k.K == TK.QIdent)
                {
                    int d1 = NextSigIn(t, i), d2 = NextSigIn(t, d1), d3 = NextSigIn(t, d2), d4 = NextSigIn(t, d3), d5 = NextSigIn(t, d4);
                    if (d5 < t.Count && t[d1].K == TK.Dot && (t[d2].K == TK.Ident || t[d2].K == TK.QIdent) && t[d3].K == TK.Dot
                        && (t[d4].K == TK.Ident || t[d4].K == TK.QIdent) && t[d4].Name.Equals("dbo", StringComparison.OrdinalIgnoreCase) && t[d5].K == TK.Dot)
                    { i = d3; continue; } // drop "srv.db."
                }
                if (k.K == TK.QIdent)
                {
                    string nm = k.Name;
                    // T-SQL takes "JOIN[t]" or "[a]AS": keep the words apart once the brackets go
                    if (o.Count > 0 && (o[o.Count - 1].K == TK.Ident || o[o.Count - 1].K == TK.Num)) o.Add(new Token(TK.Ws, " "));
                    o.Add(new Token(TK.Ident, IsSimpleName(nm) && !PgReserved.Contains(nm) ? nm : "\"" + nm.ToLowerInvariant().Replace("\"", "\"\"") + "\""));
                    if (i + 1 < t.Count && (t[i + 1].K == TK.Ident || t[i + 1].K == TK.Num)) o.Add(new Token(TK.Ws, " "));
                    continue;
                }
                if (k.K == TK.Str)
                {
                    // AS 'alias' -> AS "alias"
                    int p = PrevSig(o, o.Count);
                    if (p >= 0 && o[p].Is("AS"))
                    {
                        string nm = k.T.Substring(1, k.T.Length - 2).Replace("''", "'");
                        o.Add(new Token(TK.Ident, "\"" + nm.ToLowerInvariant().Replace("\"", "\"\"") + "\""));
                    }
                    // SQL Server ignores trailing blanks when it compares strings: col = 'R ' finds 'R'
                    else if (inCondition && p >= 0 && o[p].K == TK.Op && (o[p].T == "=" || o[p].T == "<>" || o[p].T == "!=")
                             && k.T.StartsWith("'") && k.T.EndsWith(" '"))
                        o.Add(new Token(TK.Str, k.T.Substring(0, k.T.Length - 1).TrimEnd(' ') + "'"));
                    else o.Add(new Token(TK.Str, k.T));
                    continue;
                }
                if (k.K == TK.Num && k.T.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
                { o.Add(new Token(TK.Raw, "'\\x" + k.T.Substring(2) + "'::bytea")); continue; }
                // @@IDENTITY becomes lastval(). In SQL Server, @@IDENTITY gives the last identity
                // value of the session. PostgreSQL's lastval() gives the last value that nextval
                // produced on any sequence in the session, and it raises an error when nextval has
                // not yet been called in that session. In SQL Server, @@IDENTITY is NULL in that
                // case.
                if (k.K == TK.Var && (k.T.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase)))
                { o.Add(new Token(TK.Raw, "lastval()")); continue; }
                if (k.K == TK.Ident)
                {
                    // db.dbo.table / db..table -> dbo.table
                    int j1 = NextSigIn(t, i);
                    if (j1 < t.Count && t[j1].K == TK.Dot)
                    {
                        int j2 = NextSigIn(t, j1);
                        if (j2 < t.Count && t[j2].K == TK.Dot)
                        { o.Add(new Token(TK.Ident, "dbo")); o.Add(new Token(TK.Dot, ".")); i = j2; continue; }
                        if (j2 < t.Count && (t[j2].Is("dbo") || (t[j2].K == TK.QIdent && t[j2].Name.Equals("dbo", StringComparison.OrdinalIgnoreCase))))
                        {
                            int j3 = NextSigIn(t, j2);
                            if (j3 < t.Count && t[j3].K == TK.Dot) { i = j1; continue; } // drop "db."
                        }
                    }
                    // SCOPE_IDENTITY and IDENT_CURRENT both become lastval() with their argument
                    // list emptied. In SQL Server, IDENT_CURRENT('t') gives the last identity of
                    // table t from any session. Here the table name is dropped, and the value is
                    // the session's last sequence value, whatever table produced it.
                    // SCOPE_IDENTITY's limit to the current scope is lost too, so a sequence used
                    // by a trigger counts.
                    if (k.Is("SCOPE_IDENTITY") || k.Is("IDENT_CURRENT")) { o.Add(new Token(TK.Ident, "lastval")); SkipArgsKeepEmpty(t, ref i, o); continue; }
                    if (k.Is("ISNULL") && NextIs(t, i, TK.LParen)) { o.Add(new Token(TK.Ident, "COALESCE")); continue; }
                    // Every LIKE becomes ILIKE, so a pattern always matches case-insensitively. In
                    // SQL Server, LIKE follows the collation of the column or expression, so a
                    // case-sensitive collation there still gives a case-sensitive match.
                    if (k.Is("LIKE")) { o.Add(new Token(TK.Ident, "ILIKE")); continue; }
                    // COLLATE Latin1_General_CI_AS: dropped (comparisons are made case-insensitive elsewhere or not at all)
                    if (k.Is("COLLATE")) { int j = NextSigIn(t, i); if (j < t.Count) { i = j; continue; } }
                    // CROSS APPLY x -> CROSS JOIN LATERAL x (a plain table: CROSS JOIN table)
                    if (k.Is("APPLY") && o.Count > 0 && o[PrevSig(o, o.Count)].Is("CROSS"))
                    {
                        int q = NextSigIn(t, i);
                        while (q < t.Count && (t[q].K == TK.Ident || t[q].K == TK.QIdent) && NextIs(t, q, TK.Dot)) q = NextSigIn(t, NextSigIn(t, q));
                        bool table = q < t.Count && (t[q].K == TK.Ident || t[q].K == TK.QIdent) && !NextIs(t, q, TK.LParen);
                        o.Add(new Token(TK.Ident, table ? "JOIN" : "JOIN LATERAL")); continue;
                    }
                    // src UNPIVOT (v FOR n IN (c1, c2)) AS o -> src CROSS JOIN LATERAL (SELECT * FROM
                    // (VALUES ('c1', c1), ('c2', c2)) AS u(n, v) WHERE v IS NOT NULL) AS o (NULLs drop, as there)
                    if (k.Is("UNPIVOT") && NextIs(t, i, TK.LParen))
                    {
                        int lp = NextSigIn(t, i), e = MatchParen(t, lp);
                        var sig = t.Skip(lp + 1).Take(e - lp - 1).Where(x => !x.Trivia).ToList();
                        if (sig.Count > 5 && sig[1].Is("FOR") && sig[3].Is("IN") && sig[4].K == TK.LParen)
                        {
                            var cols = sig.Skip(5).Where(x => x.K == TK.Ident || x.K == TK.QIdent).Select(x => x.Name).ToList();
                            string v = sig[0].Name, n = sig[2].Name;
                            o.Add(new Token(TK.Raw, "CROSS JOIN LATERAL (SELECT * FROM (VALUES " +
                                string.Join(", ", cols.Select(c => "('" + c + "', " + c + ")")) + ") AS unpivot_(" + n + ", " + v +
                                ") WHERE " + v + " IS NOT NULL)"));
                            i = e; continue;
                        }
                    }
                    // WITH (NOLOCK) / (NOLOCK)
                    if (k.Is("WITH") && NextIs(t, i, TK.LParen) && IsHintList(t, NextSigIn(t, i), out int endH)) { i = endH; continue; }
                }
                if (k.K == TK.LParen && IsHintList(t, i, out int endH2) && PrevSig(o, o.Count) >= 0 && o[PrevSig(o, o.Count)].K == TK.Ident
                    && !o[PrevSig(o, o.Count)].Is("IN"))
                { i = endH2; continue; }
                o.Add(k);
            }
            // Pass 2: CONVERT / CAST types / DATEADD units / CHAR() / TOP / DELETE without FROM.
            var r = RewriteCalls(o, 0, o.Count);
            return string.Concat(r.Select(x => x.T)).Trim();
        }

        static bool IsHintList(List<Token> t, int i, out int end)
        {
            end = i;
            if (i >= t.Count || t[i].K != TK.LParen) return false;
            int j = NextSigIn(t, i); bool any = false;
            while (j < t.Count)
            {
                // Table hints such as NOLOCK, UPDLOCK or HOLDLOCK are removed entirely, so none of
                // them takes or avoids a lock here. In SQL Server, UPDLOCK and HOLDLOCK hold locks
                // until the transaction ends, and NOLOCK reads uncommitted rows. A list that holds
                // anything other than these words and commas is left as it is.
                if (t[j].K == TK.Ident && Hints.Contains(t[j].T)) any = true;
                else if (t[j].K == TK.Comma) { }
                else if (t[j].K == TK.RParen) { end = j; return any; }
                else return false;
                j = NextSigIn(t, j);
            }
            return false;
        }

        static void SkipArgsKeepEmpty(List<Token> t, ref int i, List<Token> o)
        {
            int j = NextSigIn(t, i);
            if (j < t.Count && t[j].K == TK.LParen) { int e = MatchParen(t, j); o.Add(new Token(TK.Raw, "()")); i = e; }
        }

        static int NextSigIn(List<Token> t, int i) { i++; while (i < t.Count && t[i].Trivia) i++; return i; }
        static int PrevSig(List<Token> t, int i) { i--; while (i >= 0 && t[i].Trivia) i--; return i; }
        static bool NextIs(List<Token> t, int i, TK k) { int j = NextSigIn(t, i); return j < t.Count && t[j].K == k; }

        static int MatchParen(List<Token> t, int open)
        {
            int d = 0;
            for (int i = open; i < t.Count; i++)
            {
                if (t[i].K == TK.LParen) d++;
                else if (t[i].K == TK.RParen && --d == 0) return i;
            }
            return t.Count - 1;
        }

        /// <summary>Split the tokens between parens (exclusive) on top-level commas.</summary>
        static List<List<Token>> SplitArgs(List<Token> t, int from, int to)
        {
            var res = new List<List<Token>> { new List<Token>() };
            int d = 0;
            for (int i = from; i < to; i++)
            {
                var k = t[i];
                if (k.K == TK.LParen) d++; else if (k.K == TK.RParen) d--;
                if (k.K == TK.Comma && d == 0) { res.Add(new List<Token>()); continue; }
                res[res.Count - 1].Add(k);
            }
            return res;
        }

        static string Txt(List<Token> t) => string.Concat(t.Select(x => x.T)).Trim();

        /// <summary>Parse a type from tokens like: varchar ( 10 ) -> pg type.</summary>
        static string TypeOf(List<Token> t)
        {
            var sig = t.Where(x => !x.Trivia).ToList();
            if (sig.Count == 0) return "text";
            string name = sig[0].K == TK.QIdent ? sig[0].Name : sig[0].T;
            string args = null;
            int lp = sig.FindIndex(x => x.K == TK.LParen);
            if (lp > 0) args = string.Concat(sig.Skip(lp + 1).TakeWhile(x => x.K != TK.RParen).Select(x => x.T));
            else if (sig.Count > 1) name = string.Join(" ", sig.Select(x => x.T)); // e.g. double precision
            return MapType(name, args);
        }

        static List<Token> RewriteCalls(List<Token> t, int from, int to)
        {
            var o = new List<Token>();
            string limitText = null; // SELECT TOP n: becomes LIMIT n at the end of this (sub)query
            bool afterUnion = false, unionSelectList = false; // select list of a UNION branch after the first
            for (int i = from; i < to; i++)
            {
                var k = t[i];
                if (k.Is("UNION")) afterUnion = true;
                else if (k.Is("SELECT")) unionSelectList = afterUnion;
                else if (k.Is("FROM") || k.Is("WHERE") || k.Is("ORDER") || k.Is("GROUP")) unionSelectList = false;
                // a bare integer column in a later UNION branch (SELECT ..., 0 LOCKED, ...): SQL Server converts
                // the other branch's strings to int; PostgreSQL can't match varchar and int, so the literal is left
                // untyped and takes the other branches' type
                if (unionSelectList && k.K == TK.Num && k.T.All(char.IsDigit))
                {
                    int p = PrevSig(o, o.Count), n = NextSigIn(t, i);
                    if (p >= 0 && (o[p].Is("SELECT") || o[p].Is("DISTINCT") || o[p].K == TK.Comma)
                        && (n >= to || t[n].K == TK.Comma || t[n].K == TK.Ident || t[n].K == TK.QIdent))
                    { o.Add(new Token(TK.Str, "'" + k.T + "'")); continue; }
                }
                if (k.K == TK.LParen)
                {
                    // recurse into parenthesised groups so TOP inside subqueries gets its own LIMIT
                    int e = MatchParen(t, i);
                    o.Add(k);
                    o.AddRange(RewriteCalls(t, i + 1, Math.Min(e, to)));
                    if (e < to) o.Add(t[e]);
                    i = e;
                    continue;
                }
                if (k.K == TK.Ident)
                {
                    int j = NextSigIn(t, i);
                    bool call = j < to && t[j].K == TK.LParen;
                    string u = k.U;
                    // CONVERT(type, x[, style]); a qualified name (db.dbo.CONVERT(...)) is a function of the product's
                    bool qualified = PrevSig(o, o.Count) >= 0 && o[PrevSig(o, o.Count)].K == TK.Dot;
                    if (call && u == "CONVERT" && !qualified)
                    {
                        int e = MatchParen(t, j);
                        var args = SplitArgs(t, j + 1, e);
                        if (args.Count >= 2)
                        {
                            string pgType = TypeOf(args[0]);
                            string expr = Txt(RewriteCalls(args[1], 0, args[1].Count));
                            string style = args.Count > 2 ? Txt(args[2]) : null;
                            o.Add(new Token(TK.Raw, ConvertExpr(pgType, expr, style)));
                            i = e; continue;
                        }
                    }
                    if (call && (u == "CAST" || u == "TRY_CAST"))
                    {
                        int e = MatchParen(t, j);
                        // find top-level AS
                        int d = 0, asAt = -1;
                        for (int q = j + 1; q < e; q++)
                        {
                            if (t[q].K == TK.LParen) d++; else if (t[q].K == TK.RParen) d--;
                            else if (d == 0 && t[q].Is("AS")) asAt = q;
                        }
                        if (asAt > 0)
                        {
                            string expr = Txt(RewriteCalls(t, j + 1, asAt));
                            string pgType = TypeOf(t.GetRange(asAt + 1, e - asAt - 1));
                            o.Add(new Token(TK.Raw, ConvertExpr(pgType, expr, null)));
                            i = e; continue;
                        }
                    }
                    if (call && DateFuncs.Contains(u))
                    {
                        int e = MatchParen(t, j);
                        var args = SplitArgs(t, j + 1, e);
                        var parts = new List<string> { "'" + Txt(args[0]).ToLowerInvariant().Trim('\'') + "'" };
                        for (int a = 1; a < args.Count; a++) parts.Add(Txt(RewriteCalls(args[a], 0, args[a].Count)));
                        o.Add(new Token(TK.Raw, "dbo." + k.T.ToLowerInvariant() + "(" + string.Join(", ", parts) + ")"));
                        i = e; continue;
                    }
                    // CHAR(n) and NCHAR(n) become PostgreSQL's chr(n), which takes a Unicode code
                    // point. SQL Server's CHAR gives NULL for n outside 0 to 255, while chr raises
                    // an error for 0 and gives the code-point character for values above 255.
                    if (call && (u == "CHAR" || u == "NCHAR")) { o.Add(new Token(TK.Ident, "chr")); continue; }
                    if (u == "TOP" && o.Count > 0)
                    {
                        int p = PrevSig(o, o.Count);
                        if (p >= 0 && (o[p].Is("SELECT") || o[p].Is("DISTINCT")) && j < to)
                        {
                            if (t[j].K == TK.Num) { limitText = t[j].T; i = j; continue; }
                            if (t[j].K == TK.LParen) { int e = MatchParen(t, j); limitText = Txt(RewriteCalls(t, j + 1, e)); i = e; continue; }
                            if (t[j].K == TK.Var) { limitText = t[j].T; i = j; continue; }
                        }
                    }
                    // DELETE tbl WHERE ... -> DELETE FROM tbl WHERE ...
                    if (u == "DELETE" && j < to && t[j].K == TK.Ident && !t[j].Is("FROM"))
                    {
                        o.Add(k); o.Add(new Token(TK.Raw, " FROM")); continue;
                    }
                }
                o.Add(k);
            }
            if (limitText != null)
            {
                while (o.Count > 0 && o[o.Count - 1].Trivia) o.RemoveAt(o.Count - 1);
                o.Add(new Token(TK.Raw, " LIMIT " + limitText));
            }
            return o;
        }

        static string ConvertExpr(string pgType, string expr, string style)
        {
            string st = string.IsNullOrEmpty(style) ? "-1" : style;
            if (IsDateType(pgType))
                return pgType == "timestamp" ? $"dbo.tsql_todatetime({expr}, {st})" : $"CAST(dbo.tsql_todatetime({expr}, {st}) AS {pgType})";
            if (IsStringType(pgType))
                return $"CAST(dbo.tsql_tostr({expr}, {st}) AS {pgType})";
            if (pgType == "bytea") return $"dbo.tsql_tobin({expr})";
            return $"CAST({expr} AS {pgType})";
        }

        /// <summary>Identifier spellings in a statement: lower-case name -> the spelling of its first alias
        /// (after AS, or bare after a select-list expression), else its first spelling.</summary>
        public static void CollectSpellings(IEnumerable<Token> toks, Dictionary<string, string> map)
        {
            var sig = toks.Where(t => !t.Trivia).ToList();
            var aliases = new Dictionary<string, string>();
            var outer = new Stack<bool>();
            bool inSelect = false;
            for (int i = 0; i < sig.Count; i++)
            {
                Token k = sig[i], prev = i > 0 ? sig[i - 1] : null, next = i + 1 < sig.Count ? sig[i + 1] : null;
                if (k.K == TK.LParen) { outer.Push(inSelect); inSelect = false; }
                else if (k.K == TK.RParen) inSelect = outer.Count > 0 && outer.Pop();
                else if (k.Is("SELECT")) inSelect = true;
                else if (k.Is("FROM")) inSelect = false;
                string nm = null;
                if (k.K == TK.Ident) nm = k.T;
                else if (k.K == TK.QIdent) nm = k.Name;
                else if (k.K == TK.Str && prev != null && prev.Is("AS")) nm = k.T.Substring(1, k.T.Length - 2).Replace("''", "'");
                if (nm == null) continue;
                string l = nm.ToLowerInvariant();
                if (!map.ContainsKey(l)) map[l] = nm;
                bool bare = inSelect && k.K != TK.Str && EndsExpression(sig, i - 1)
                            && (next == null || next.K == TK.Comma || next.K == TK.Semi || next.K == TK.RParen || next.Is("FROM"));
                if ((bare || prev != null && prev.Is("AS")) && !aliases.ContainsKey(l)) aliases[l] = nm;
            }
            foreach (var a in aliases) map[a.Key] = a.Value;
        }

        /// <summary>sig[j] ends a select-list expression: a name, literal or ')', not SELECT [DISTINCT] [TOP n].</summary>
        static bool EndsExpression(List<Token> sig, int j)
        {
            if (j < 0) return false;
            var t = sig[j];
            if (t.K == TK.Num) return !(j > 0 && sig[j - 1].Is("TOP"));
            if (t.K == TK.RParen) return !(j > 2 && sig[j - 3].Is("TOP"));
            if (t.K == TK.Ident) return !(t.Is("SELECT") || t.Is("DISTINCT") || t.Is("ALL"));
            return t.K == TK.QIdent || t.K == TK.Str;
        }
    }

    /// <summary>Spellings of identifiers as written in db/schema.sql.</summary>
    static class Names
    {
        public static Dictionary<string, string> Schema = new Dictionary<string, string>();

        public static void LoadSchemaFile(string path)
        {
            try
            {
                if (string.IsNullOrEmpty(path) || !System.IO.File.Exists(path)) return;
                TSql.CollectSpellings(TSql.Tokenize(System.IO.File.ReadAllText(path)), Schema);
                Program.Log($"schema spellings: {Schema.Count} names from {path}");
            }
            catch (Exception e) { Program.Log("schema file: " + e.Message); }
        }

        public static string Spell(string pgName, Dictionary<string, string> stmt)
        {
            if (pgName == "?column?") return "";
            string l = pgName.ToLowerInvariant();
            if (stmt != null && stmt.TryGetValue(l, out var s)) return s;
            if (Schema.TryGetValue(l, out s)) return s;
            return pgName;
        }
    }
}
