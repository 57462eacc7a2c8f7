// Stand-in for SQL Server: the T-SQL side. A batch is split into statements (IF/ELSE,
// BEGIN/END, DECLARE/SET, RETURN, EXEC, DDL, DML); queries are translated to SQLite and run there
// with the variables bound as parameters; stored procedures are kept in the database file and
// their bodies run the same way.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    class Variable
    {
        public string Name;
        public TdsType Type;
        public object Value = DBNull.Value;
        public bool Output;
        public List<Token> Default;
    }

    enum TokenKind { Word, Str, Num, Var, Op }

    class Token
    {
        public TokenKind Kind;
        public string Text;
        public bool Quoted;
        public bool Is(string kw) { return Kind == TokenKind.Word && !Quoted && Text.Equals(kw, StringComparison.OrdinalIgnoreCase); }
        public bool IsOp(string op) { return Kind == TokenKind.Op && Text == op; }
        public string Upper { get { return Kind == TokenKind.Word && !Quoted ? Text.ToUpperInvariant() : null; } }
        public override string ToString() { return Text; }
    }

    class Stmt
    {
        public List<Token> Tokens;               // a simple statement
        public List<Stmt> Block;                 // BEGIN ... END
        public List<Token> Condition;            // IF / WHILE
        public Stmt Then, Else;
        public bool Loop;
    }

    class ReturnSignal : Exception { public int Value; }

    class Session : IDisposable
    {
        readonly Server server;
        SqliteConnection db;
        SqliteTransaction tran;
        public string Database { get; private set; }
        bool noCount, fmtOnly;
        long rowCount;
        int depth;

        public Session(Server server) { this.server = server; }

        public void Dispose()
        {
            if (db != null) db.Dispose();
        }

        public void Use(string name)
        {
            string file = server.DatabaseFile(name);
            if (file == null) throw new SqlError(911, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");
            if (tran != null) throw new SqlError(3902, "USE is not allowed inside a transaction here.");
            if (db != null) db.Dispose();
            db = Server.Open(file);
            RegisterFunctions(db);
            // the data file of a database has its name as logical name, the log file that name + "_LOG"
            db.CreateFunction("FILE_ID", (string f) => f == null ? (long?)null : f.Equals(Database, StringComparison.OrdinalIgnoreCase) ? 1 : f.Equals(Database + "_LOG", StringComparison.OrdinalIgnoreCase) ? 2 : (long?)null);
            Server.Exec(db, "CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, definition TEXT)");
            Database = name.Equals("master", StringComparison.OrdinalIgnoreCase) ? "master" : server.Databases().First(d => d[0].Equals(name, StringComparison.OrdinalIgnoreCase))[0];
        }

        /// <summary>Back to the state of a new login (a pooled connection is reused).</summary>
        public void Reset(string loginDatabase)
        {
            Rollback();
            noCount = fmtOnly = false;
            Use(loginDatabase);
        }

        public void Begin() { if (tran == null) tran = db.BeginTransaction(); }
        public void Commit() { if (tran != null) { tran.Commit(); tran = null; } }
        public void Rollback() { if (tran != null) { tran.Rollback(); tran = null; } }

        // ---------------------------------------------------------------- batches and procedures

        public void ExecuteBatch(string sql, Dictionary<string, Variable> vars, TdsWriter w, bool inProc)
        {
            List<Stmt> stmts = new Parser(Tokenizer.Tokenize(sql)).ParseAll();
            try
            {
                foreach (Stmt s in stmts) Run(s, vars, w, inProc);
            }
            catch (ReturnSignal) { }
        }

        public int ExecuteProcedure(string name, List<Variable> args, TdsWriter w)
        {
            name = StripSchema(name);
            if (name.StartsWith("sp_", StringComparison.OrdinalIgnoreCase) && ProcDefinition(name) == null)
                return SystemProcedure(name, args, w);
            string def = ProcDefinition(name);
            if (def == null) throw new SqlError(2812, "Could not find stored procedure '" + name + "'.");
            List<Token> tokens = Tokenizer.Tokenize(def);
            int p = 0;
            while (!tokens[p].Is("PROCEDURE") && !tokens[p].Is("PROC")) p++;
            p += 2;
            while (p < tokens.Count && tokens[p].IsOp(".")) p += 2;
            List<Variable> pars = new List<Variable>();
            if (p < tokens.Count && tokens[p].IsOp("(")) p++;
            while (p < tokens.Count && tokens[p].Kind == TokenKind.Var)
            {
                Variable v = new Variable { Name = tokens[p++].Text };
                int typeStart = p;
                while (p < tokens.Count && !tokens[p].IsOp(",") && !tokens[p].IsOp("=") && !tokens[p].Is("AS") && !tokens[p].Is("OUTPUT") && !tokens[p].Is("OUT") && !tokens[p].IsOp(")")) { if (tokens[p].IsOp("(")) { while (!tokens[p].IsOp(")")) p++; } p++; }
                v.Type = MapType(tokens.GetRange(typeStart, p - typeStart)) ?? TdsType.NVarChar(8000);
                if (p < tokens.Count && tokens[p].IsOp("="))
                {
                    p++; int ds = p;
                    while (p < tokens.Count && !tokens[p].IsOp(",") && !tokens[p].Is("AS") && !tokens[p].Is("OUTPUT") && !tokens[p].Is("OUT") && !tokens[p].IsOp(")")) p++;
                    v.Default = tokens.GetRange(ds, p - ds);
                }
                if (p < tokens.Count && (tokens[p].Is("OUTPUT") || tokens[p].Is("OUT"))) { v.Output = true; p++; }
                if (p < tokens.Count && tokens[p].IsOp(",")) p++;
                pars.Add(v);
            }
            if (p < tokens.Count && tokens[p].IsOp(")")) p++;
            while (p < tokens.Count && !tokens[p].Is("AS")) p++;
            List<Stmt> body = new Parser(tokens.GetRange(p + 1, tokens.Count - p - 1)).ParseAll();

            Dictionary<string, Variable> vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < pars.Count; i++)
            {
                Variable par = pars[i];
                Variable arg = args.FirstOrDefault(a => par.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase))
                               ?? (i < args.Count && string.IsNullOrEmpty(args[i].Name) ? args[i] : null);
                Variable local = new Variable { Name = par.Name, Type = par.Type };
                if (arg != null) local.Value = par.Type.Coerce(arg.Value);
                else if (par.Default != null) local.Value = par.Type.Coerce(Eval(par.Default, vars));
                else throw new SqlError(201, "Procedure or function '" + name + "' expects parameter '" + par.Name + "', which was not supplied.");
                vars[par.Name] = local;
            }
            // Only named arguments are checked. Positional arguments beyond the declared
            // parameters are dropped without error, whereas SQL Server rejects them with error
            // 8144.
            foreach (Variable a in args)
                if (!string.IsNullOrEmpty(a.Name) && !vars.ContainsKey(a.Name))
                    throw new SqlError(8145, a.Name + " is not a parameter for procedure " + name + ".");

            bool savedNoCount = noCount;
            int ret = 0;
            depth++;
            try
            {
                if (depth > 32) throw new SqlError(217, "Maximum stored procedure nesting level exceeded (limit 32).");
                foreach (Stmt s in body) Run(s, vars, w, true);
            }
            catch (ReturnSignal r) { ret = r.Value; }
            finally { depth--; noCount = savedNoCount; }
            // A value goes back for any argument the caller marked OUTPUT, even when the parameter
            // lacks OUTPUT in the definition; SQL Server raises error 8162 in that case.
            // Positional arguments have no name, so they never receive a value here, unlike SQL
            // Server, which also returns OUTPUT values by position.
            foreach (Variable a in args)
            {
                Variable local;
                if (a.Output && vars.TryGetValue(a.Name ?? "", out local)) a.Value = local.Value;
            }
            return ret;
        }

        int SystemProcedure(string name, List<Variable> args, TdsWriter w)
        {
            switch (name.ToLowerInvariant())
            {
                // The parameter definition string in the second argument is not read. Each
                // parameter keeps the NVarChar(8000) typing that Exec gives every argument,
                // instead of the declared type that SQL Server applies.
                case "sp_executesql":
                    {
                        Dictionary<string, Variable> vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
                        for (int i = 2; i < args.Count; i++) vars[args[i].Name] = args[i];
                        ExecuteBatch(Convert.ToString(args[0].Value), vars, w, true);
                        return 0;
                    }
                case "sp_configure": case "sp_addsrvrolemember": case "sp_addrolemember":
                    return 0;   // server options and roles: SQLite has none
                default: throw new SqlError(2812, "Could not find stored procedure '" + name + "'.");
            }
        }

        string ProcDefinition(string name)
        {
            return Server.Scalar(db, "SELECT definition FROM __procedures WHERE name = @p0", name) as string;
        }

        // ---------------------------------------------------------------- statements

        void Run(Stmt s, Dictionary<string, Variable> vars, TdsWriter w, bool inProc)
        {
            if (s.Block != null) { foreach (Stmt b in s.Block) Run(b, vars, w, inProc); return; }
            if (s.Condition != null)
            {
                if (s.Loop)
                {
                    // The 100000-iteration cap belongs to this stub; SQL Server has no such limit.
                    // BREAK and CONTINUE are not among the parser's statement keywords, so they
                    // are not honored inside the loop as they are in SQL Server.
                    for (int guard = 0; Truth(s.Condition, vars); guard++)
                    {
                        if (guard > 100000) throw new SqlError(50000, "WHILE loop did not end.");
                        Run(s.Then, vars, w, inProc);
                    }
                }
                else if (Truth(s.Condition, vars)) Run(s.Then, vars, w, inProc);
                else if (s.Else != null) Run(s.Else, vars, w, inProc);
                return;
            }
            try
            {
                Simple(s.Tokens, vars, w, inProc);
            }
            catch (SqliteException e)
            {
                throw Translate(e);
            }
        }

        static SqlError Translate(SqliteException e)
        {
            string m = e.Message;
            int i = m.IndexOf("no such table: ", StringComparison.Ordinal);
            if (i >= 0) return new SqlError(208, "Invalid object name '" + m.Substring(i + 15).Trim().TrimEnd('.', '\'') + "'.");
            i = m.IndexOf("no such column: ", StringComparison.Ordinal);
            if (i >= 0) return new SqlError(207, "Invalid column name '" + m.Substring(i + 16).Trim().TrimEnd('.', '\'') + "'.");
            if (m.Contains("UNIQUE constraint failed")) return new SqlError(2627, "Violation of PRIMARY KEY or UNIQUE constraint. " + m);
            if (m.Contains("NOT NULL constraint failed")) return new SqlError(515, "Cannot insert the value NULL into column. " + m);
            if (m.Contains("already exists")) return new SqlError(2714, "There is already an object with that name in the database. " + m);
            if (m.Contains("syntax error")) return new SqlError(102, "Incorrect syntax. " + m, 15);
            return new SqlError(50000, m);
        }

        void Done(TdsWriter w, bool inProc, int curCmd, long rows, bool count)
        {
            rowCount = rows;
            w.Done(inProc ? (byte)0xFF : (byte)0xFD, 0x01 | (count && !noCount ? 0x10 : 0), curCmd, rows);
        }

        void Simple(List<Token> t, Dictionary<string, Variable> vars, TdsWriter w, bool inProc)
        {
            if (t.Count == 0) return;
            string kw = t[0].Upper;
            switch (kw)
            {
                case "SELECT":
                case "WITH":
                case "INSERT":
                case "UPDATE":
                case "DELETE":
                    Dml(t, vars, w, inProc);
                    return;
                case "DECLARE":
                    {
                        foreach (List<Token> part in SplitTop(t.GetRange(1, t.Count - 1), ","))
                        {
                            Variable v = new Variable { Name = part[0].Text };
                            int eq = part.FindIndex(x => x.IsOp("="));
                            List<Token> type = part.GetRange(1, (eq < 0 ? part.Count : eq) - 1);
                            if (type.Count > 0 && type[0].Is("AS")) type.RemoveAt(0);
                            v.Type = MapType(type) ?? TdsType.NVarChar(8000);
                            if (eq >= 0) v.Value = v.Type.Coerce(Eval(part.GetRange(eq + 1, part.Count - eq - 1), vars));
                            vars[v.Name] = v;
                        }
                        return;
                    }
                case "SET":
                    {
                        if (t.Count > 1 && t[1].Kind == TokenKind.Var)
                        {
                            Variable v = Var(vars, t[1].Text);
                            int op = 2;
                            object val = Eval(t.GetRange(op + 1, t.Count - op - 1), vars);
                            v.Value = v.Type.Coerce(val);
                        }
                        else if (t.Count > 2 && t[1].Is("NOCOUNT")) noCount = t[2].Is("ON");
                        else if (t.Count > 2 && t[1].Is("FMTONLY")) fmtOnly = t[2].Is("ON");
                        return;   // other SET options (ANSI_NULLS, QUOTED_IDENTIFIER, ...) have no SQLite counterpart
                    }
                case "RETURN":
                    throw new ReturnSignal { Value = t.Count > 1 ? Convert.ToInt32(Eval(t.GetRange(1, t.Count - 1), vars)) : 0 };
                case "EXEC":
                case "EXECUTE":
                    Exec(t, vars, w);
                    return;
                case "PRINT":
                    w.Error(true, 0, 1, 0, ToText(Eval(t.GetRange(1, t.Count - 1), vars)), null);
                    return;
                case "RAISERROR":
                case "THROW":
                    {
                        List<Token> inner = t.Count > 1 && t[1].IsOp("(") ? t.GetRange(2, t.Count - 3) : t.GetRange(1, t.Count - 1);
                        List<List<Token>> parts = SplitTop(inner, ",");
                        // THROW with no arguments, which rethrows inside CATCH in SQL Server,
                        // gives a generic error here. The error number given to THROW is not used,
                        // and every raised error carries 50000.
                        if (parts.Count == 0) throw new SqlError(50000, "Error raised.");
                        int msgIndex = kw == "THROW" && parts.Count > 1 ? 1 : 0;
                        int sev = kw == "RAISERROR" && parts.Count > 1 ? Convert.ToInt32(Eval(parts[1], vars)) : 16;
                        string text = ToText(Eval(parts[msgIndex], vars)) ?? "";
                        int argIndex = 3;
                        if (kw == "RAISERROR")   // %s, %d, %i placeholders take the arguments after the state
                            text = System.Text.RegularExpressions.Regex.Replace(text, "%[-+ 0#]*[0-9]*[sdiu]", m => argIndex < parts.Count ? ToText(Eval(parts[argIndex++], vars)) ?? "(null)" : m.Value);
                        // Severity is clamped to 11–18, so severity 10 becomes 11. As a result,
                        // RAISERROR with severity 10 or lower throws and ends the batch here. SQL
                        // Server would send it as an informational message and keep running.
                        throw new SqlError(50000, text, (byte)Math.Max(11, Math.Min(sev, 18)));
                    }
                case "USE":
                    Use(t[1].Text);
                    return;
                case "CREATE":
                case "ALTER":
                    Create(t, vars, w, inProc);
                    return;
                case "DROP":
                    Drop(t);
                    return;
                case "TRUNCATE":
                    // This runs a plain DELETE, so an AUTOINCREMENT column keeps counting from its
                    // old high value. SQL Server's TRUNCATE TABLE would instead restart it at the
                    // seed.
                    Server.Exec(db, "DELETE FROM " + Name(t[2 + SchemaSkip(t, 2)]));
                    return;
                case "BEGIN":
                    Begin();
                    return;
                case "COMMIT":
                    Commit();
                    return;
                case "ROLLBACK":
                    Rollback();
                    return;
                case "BACKUP":
                case "RESTORE":
                    Backup(t, vars);
                    return;
                case "DBCC":
                    {
                        string what = t[1].Upper;
                        if (what == "CHECKDB")
                        {
                            string ok = ToText(Server.Scalar(db, "PRAGMA integrity_check"));
                            if (ok != "ok") throw new SqlError(8928, "DBCC CHECKDB found errors: " + ok);
                        }
                        else if (what == "SHRINKDATABASE" || what == "SHRINKFILE") { if (tran == null) Server.Exec(db, "VACUUM"); }
                        w.Error(true, 2528, 1, 10, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.", null);
                        return;
                    }
                case "RECONFIGURE":
                case "GRANT":
                case "DENY":
                case "REVOKE":
                // GO is taken as a statement that does nothing, so the batch runs past it with the
                // same variables. SQL Server itself rejects GO, which only client tools treat as a
                // batch separator.
                case "GO":
                    return;   // permissions: SQLite has none
                default:
                    throw new SqlError(102, "Incorrect syntax near '" + t[0].Text + "'.", 15);
            }
        }

        void Dml(List<Token> t, Dictionary<string, Variable> vars, TdsWriter w, bool inProc)
        {
            // SELECT @v = expr, ... assigns from the last row
            int first = 1;
            if (t[0].Is("SELECT") && first < t.Count && t[first].Is("TOP")) first += t[first + 1].IsOp("(") ? 4 : 2;
            if (t[0].Is("SELECT") && first + 1 < t.Count && t[first].Kind == TokenKind.Var && t[first + 1].IsOp("="))
            {
                int from = FindTop(t, first, "FROM");
                List<List<Token>> items = SplitTop(t.GetRange(first, (from < 0 ? t.Count : from) - first), ",");
                List<Token> q = new List<Token> { t[0] };
                if (first > 1) q.AddRange(t.GetRange(1, first - 1));
                for (int i = 0; i < items.Count; i++)
                {
                    if (i > 0) q.Add(new Token { Kind = TokenKind.Op, Text = "," });
                    q.AddRange(items[i].Skip(2));
                }
                if (from >= 0) q.AddRange(t.GetRange(from, t.Count - from));
                ResultSet rs = Query(q, vars);
                if (rs.Rows.Count > 0)
                {
                    object[] last = rs.Rows[rs.Rows.Count - 1];
                    for (int i = 0; i < items.Count; i++) { Variable v = Var(vars, items[i][0].Text); v.Value = v.Type.Coerce(last[i]); }
                }
                rowCount = rs.Rows.Count;
                return;
            }
            string kind = t[0].Upper;
            if (kind == "WITH")
            {
                Token main = t.FirstOrDefault(x => x.Is("INSERT") || x.Is("UPDATE") || x.Is("DELETE"));
                kind = main == null ? "SELECT" : main.Upper;
            }
            if (fmtOnly && kind != "SELECT") return;   // SET FMTONLY ON: metadata only
            if (kind == "SELECT")
            {
                ResultSet rs = Query(t, vars);
                if (fmtOnly) rs.Rows.Clear();
                w.Results(rs);
                Done(w, inProc, 0xC1, rs.Rows.Count, true);
                return;
            }
            // INSERT ... EXEC is refused here, though SQL Server supports it.
            if (kind == "INSERT" && t.Any(x => x.Is("EXEC") || x.Is("EXECUTE")))
                throw new SqlError(50000, "INSERT ... EXEC is not supported.");
            using (SqliteCommand cmd = Command(t, vars))
            {
                int n = cmd.ExecuteNonQuery();
                Done(w, inProc, kind == "INSERT" ? 0xC3 : kind == "DELETE" ? 0xC4 : 0xC5, n, true);
            }
        }

        void Exec(List<Token> t, Dictionary<string, Variable> vars, TdsWriter w)
        {
            int p = 1;
            Variable retVar = null;
            if (t[p].Kind == TokenKind.Var && p + 1 < t.Count && t[p + 1].IsOp("=")) { retVar = Var(vars, t[p].Text); p += 2; }
            if (t[p].IsOp("("))
            {   // EXEC('dynamic sql')
                ExecuteBatch(ToText(Eval(t.GetRange(p, t.Count - p), vars)), new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase), w, true);
                return;
            }
            string name = t[p].Text; p++;
            while (p < t.Count && t[p].IsOp(".")) { name = t[p + 1].Text; p += 2; }
            List<Variable> args = new List<Variable>();
            List<Variable> outMap = new List<Variable>();
            foreach (List<Token> part in SplitTop(t.GetRange(p, t.Count - p), ","))
            {
                if (part.Count == 0) continue;
                Variable a = new Variable();
                List<Token> expr = part;
                if (part.Count > 1 && part[0].Kind == TokenKind.Var && part[1].IsOp("=")) { a.Name = part[0].Text; expr = part.GetRange(2, part.Count - 2); }
                if (expr.Count > 0 && (expr[expr.Count - 1].Is("OUTPUT") || expr[expr.Count - 1].Is("OUT")))
                {
                    a.Output = true; expr = expr.GetRange(0, expr.Count - 1);
                }
                a.Value = Eval(expr, vars);
                a.Type = TdsType.NVarChar(8000);
                args.Add(a);
                outMap.Add(a.Output && expr.Count == 1 && expr[0].Kind == TokenKind.Var ? Var(vars, expr[0].Text) : null);
            }
            int ret = ExecuteProcedure(name, args, w);
            for (int i = 0; i < args.Count; i++) if (outMap[i] != null) outMap[i].Value = outMap[i].Type.Coerce(args[i].Value);
            if (retVar != null) retVar.Value = retVar.Type.Coerce(ret);
        }

        void Create(List<Token> t, Dictionary<string, Variable> vars, TdsWriter w, bool inProc)
        {
            int p = 1;
            if (t[p].Is("OR")) p += 2;
            string what = t[p].Upper;
            if (what == "UNIQUE") { p++; what = t[p].Upper; }
            if (what == "CLUSTERED" || what == "NONCLUSTERED") { p++; what = t[p].Upper; }
            switch (what)
            {
                case "DATABASE": CreateDatabase(t, p + 1); return;
                case "LOGIN":
                    // Only the login name is stored; the password and other options are not read.
                    if (t[0].Is("CREATE")) using (SqliteConnection m = server.OpenMaster()) Server.Exec(m, "INSERT OR IGNORE INTO syslogins (name) VALUES (@p0)", t[p + 1].Text);
                    return;
                case "USER": case "ROLE": case "SCHEMA": return;   // no permissions in SQLite
                case "PROC":
                case "PROCEDURE":
                    {
                        string name = t[p + 1 + SchemaSkip(t, p + 1)].Text;
                        string def = "CREATE PROCEDURE " + Tokenizer.Join(t.GetRange(p + 1, t.Count - p - 1));
                        bool exists = ProcDefinition(name) != null;
                        // ALTER PROCEDURE of a missing procedure simply stores it, where SQL
                        // Server fails with error 208. The body is not checked until it runs,
                        // unlike SQL Server, which reports syntax errors at creation.
                        if (t[0].Is("CREATE") && p == 1 && exists) throw new SqlError(2714, "There is already an object named '" + name + "' in the database.");
                        Server.Exec(db, "INSERT OR REPLACE INTO __procedures (name, definition) VALUES (@p0, @p1)", name, def);
                        return;
                    }
                case "TABLE":
                    if (t[0].Is("ALTER")) { AlterTable(t, p + 1); return; }
                    Server.Exec(db, CreateTable(t, p + 1));
                    return;
                case "INDEX":
                    {
                        int on = t.FindIndex(x => x.Is("ON"));
                        int close = t.FindIndex(on, x => x.IsOp(")"));
                        string sql = "CREATE " + (t.Take(p).Any(x => x.Is("UNIQUE")) ? "UNIQUE " : "") + "INDEX IF NOT EXISTS " + Name(t[p + 1]) + " ON "
                                     + Name(t[on + 1 + SchemaSkip(t, on + 1)]) + " " + Tokenizer.Join(t.GetRange(on + 2 + SchemaSkip(t, on + 1), close - on - 1 - SchemaSkip(t, on + 1)), Name);
                        Server.Exec(db, sql);
                        return;
                    }
                case "VIEW":
                    {
                        string name = Name(t[p + 1 + SchemaSkip(t, p + 1)]);
                        int asAt = t.FindIndex(p, x => x.Is("AS"));
                        string select = Translate(t.GetRange(asAt + 1, t.Count - asAt - 1), vars, null);
                        if (t[0].Is("ALTER")) Server.Exec(db, "DROP VIEW IF EXISTS " + name);
                        Server.Exec(db, "CREATE VIEW " + name + " AS " + select);
                        return;
                    }
                // CREATE FUNCTION and CREATE TRIGGER reach this branch and fail with a syntax
                // error, though SQL Server supports both.
                default: throw new SqlError(102, "Incorrect syntax near '" + t[p].Text + "'.", 15);
            }
        }

        void CreateDatabase(List<Token> t, int p)
        {
            string name = t[p].Text;
            string file = null;
            int fn = t.FindIndex(x => x.Is("FILENAME"));
            if (fn > 0)
            {
                string given = t[fn + 2].Text;
                // A FILENAME that is not an absolute path starting with / in an existing folder is
                // silently ignored, and the file goes to the data folder. SQL Server would fail on
                // a path it cannot use.
                if (Path.IsPathRooted(given) && given.StartsWith("/") && Directory.Exists(Path.GetDirectoryName(given))) file = given;
            }
            lock (server.CatalogLock)
            {
                if (server.DatabaseFile(name) != null) throw new SqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
                file = file ?? Path.Combine(server.DataDir, name + ".sqlite");
                // An existing file at the path is deleted and replaced, where SQL Server refuses
                // with error 5170.
                if (File.Exists(file)) File.Delete(file);
                using (SqliteConnection c = Server.Open(file)) Server.Exec(c, "CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, definition TEXT)");
                using (SqliteConnection m = server.OpenMaster())
                    Server.Exec(m, "INSERT INTO sysdatabases (name, filename, crdate) VALUES (@p0, @p1, @p2)", name, file, Format(DateTime.Now));
            }
        }

        void Drop(List<Token> t)
        {
            string what = t[1].Upper;
            int p = 2;
            bool ifExists = t.Count > p + 1 && t[p].Is("IF") && t[p + 1].Is("EXISTS");
            if (ifExists) p += 2;
            p += SchemaSkip(t, p);
            string name = t[p].Text;
            switch (what)
            {
                case "DATABASE":
                    lock (server.CatalogLock)
                    {
                        string file = server.DatabaseFile(name);
                        if (file == null) { if (ifExists) return; throw new SqlError(3701, "Cannot drop the database '" + name + "', because it does not exist or you do not have permission."); }
                        if (name.Equals(Database, StringComparison.OrdinalIgnoreCase)) throw new SqlError(3702, "Cannot drop database \"" + name + "\" because it is currently in use.");
                        using (SqliteConnection m = server.OpenMaster()) Server.Exec(m, "DELETE FROM sysdatabases WHERE name = @p0", name);
                        SqliteConnection.ClearAllPools();
                        foreach (string f in new[] { file, file + "-journal", file + "-wal", file + "-shm" }) if (File.Exists(f)) File.Delete(f);
                    }
                    return;
                case "PROC":
                case "PROCEDURE":
                    if (Server.Exec(db, "DELETE FROM __procedures WHERE name = @p0", name) == 0 && !ifExists)
                        throw new SqlError(3701, "Cannot drop the procedure '" + name + "', because it does not exist or you do not have permission.");
                    return;
                case "TABLE":
                case "VIEW":
                    if (!ifExists && Server.Scalar(db, "SELECT name FROM sqlite_master WHERE type = @p0 AND name = @p1 COLLATE NOCASE", what.ToLowerInvariant(), name) == null)
                        throw new SqlError(3701, "Cannot drop the " + what.ToLowerInvariant() + " '" + name + "', because it does not exist or you do not have permission.");
                    Server.Exec(db, "DROP " + what + " IF EXISTS " + Name(t[p]));
                    return;
                case "INDEX":
                    Server.Exec(db, "DROP INDEX IF EXISTS " + Name(t[p]));
                    return;
                case "LOGIN":
                    using (SqliteConnection m = server.OpenMaster()) Server.Exec(m, "DELETE FROM syslogins WHERE name = @p0", name);
                    return;
                default:
                    return;   // USER, ROLE, SCHEMA: no counterpart
            }
        }

        void Backup(List<Token> t, Dictionary<string, Variable> vars)
        {
            string name = t[2].Text;
            int disk = t.FindIndex(x => x.Is("DISK"));
            string target = ToText(Eval(t.GetRange(disk + 2, 1), vars));
            string file = server.DatabaseFile(name);
            // RESTORE requires the database to exist already, whereas SQL Server can restore into
            // a new database.
            if (file == null) throw new SqlError(911, "Database '" + name + "' does not exist.");
            if (t[0].Is("BACKUP"))
            {
                // The target is always overwritten, as if WITH INIT were given. SQL Server appends
                // to an existing backup file by default.
                if (File.Exists(target)) File.Delete(target);
                using (SqliteConnection c = Server.Open(file)) Server.Exec(c, "VACUUM INTO @p0", target);
                return;
            }
            if (!File.Exists(target)) throw new SqlError(3201, "Cannot open backup device '" + target + "'. Operating system error 2(The system cannot find the file specified.).");
            if (name.Equals(Database, StringComparison.OrdinalIgnoreCase)) throw new SqlError(3101, "Exclusive access could not be obtained because the database is in use.");
            SqliteConnection.ClearAllPools();
            File.Copy(target, file, true);
        }

        // ---------------------------------------------------------------- DDL translation

        string CreateTable(List<Token> t, int p)
        {
            p += SchemaSkip(t, p);
            string table = Name(t[p]);
            int open = p + 1;
            int close = Match(t, open);
            List<List<Token>> defs = SplitTop(t.GetRange(open + 1, close - open - 1), ",");
            string identity = null;
            foreach (List<Token> d in defs)
                if (!d[0].Is("CONSTRAINT") && !d[0].Is("PRIMARY") && !d[0].Is("UNIQUE") && !d[0].Is("FOREIGN") && d.Any(x => x.Is("IDENTITY"))) identity = d[0].Text;
            List<string> outDefs = new List<string>();
            foreach (List<Token> d in defs)
            {
                int i = 0;
                StringBuilder sb = new StringBuilder();
                bool isConstraint = d[0].Is("CONSTRAINT") || d[0].Is("PRIMARY") || d[0].Is("UNIQUE") || d[0].Is("FOREIGN") || d[0].Is("CHECK");
                if (!isConstraint)
                {
                    // column: name type [(n[,m])] options
                    sb.Append(Name(d[0])).Append(' ');
                    i = 1;
                    string type = d[i].Text; i++;
                    // The length stays in the declared type, but SQLite does not enforce it.
                    // Longer values are stored whole, where SQL Server would reject them with a
                    // truncation error.
                    if (i < d.Count && d[i].IsOp("(")) { int c = Match(d, i); if (!d[i + 1].Is("max")) type += "(" + string.Join(",", d.GetRange(i + 1, c - i - 1).Where(x => !x.IsOp(",")).Select(x => x.Text)) + ")"; i = c + 1; }
                    bool isText = Regex(type, "char|text|xml|sysname");
                    if (d[0].Text == identity) sb.Append("INTEGER PRIMARY KEY AUTOINCREMENT");
                    else sb.Append(type);
                    bool collate = false;
                    for (; i < d.Count; i++)
                    {
                        Token x = d[i];
                        // The seed and increment of IDENTITY(seed, increment) are skipped. Values
                        // come from AUTOINCREMENT and start at 1 with a step of 1.
                        if (x.Is("IDENTITY")) { if (i + 1 < d.Count && d[i + 1].IsOp("(")) i = Match(d, i + 1); continue; }
                        if (x.Is("CONSTRAINT")) { i++; continue; }
                        if (x.Is("CLUSTERED") || x.Is("NONCLUSTERED") || x.Is("ROWGUIDCOL") || x.Is("SPARSE")) continue;
                        if (x.Is("PRIMARY") && d[0].Text == identity) { i++; continue; }
                        if (x.Is("PRIMARY") && identity != null) { sb.Append(" UNIQUE"); i++; continue; }
                        // Any collation name becomes NOCASE, so a case-sensitive SQL Server
                        // collation still compares ignoring case. NOCASE also folds only ASCII
                        // letters.
                        if (x.Is("COLLATE")) { sb.Append(" COLLATE NOCASE"); collate = true; i++; continue; }
                        if (x.Is("DEFAULT"))
                        {
                            int end = i + 1;
                            if (d[end].IsOp("(")) end = Match(d, end); else if (d[end].IsOp("-")) end++;
                            else if (end + 1 < d.Count && d[end + 1].IsOp("(")) end = Match(d, end + 1);   // DEFAULT GETDATE()
                            sb.Append(" DEFAULT (").Append(Translate(d.GetRange(i + 1, end - i), null, null)).Append(')');
                            i = end;
                            continue;
                        }
                        if (x.Is("WITH") || x.Is("ON") && i + 1 < d.Count && !d[i + 1].Is("DELETE") && !d[i + 1].Is("UPDATE")) break;
                        sb.Append(' ').Append(Lit(x));
                    }
                    if (isText && !collate) sb.Append(" COLLATE NOCASE");
                }
                else
                {
                    if (d[0].Is("CONSTRAINT")) i = 2;
                    if (d[i].Is("PRIMARY") && identity != null)
                    {
                        int o = d.FindIndex(i, x => x.IsOp("("));
                        List<Token> cols = d.GetRange(o + 1, Match(d, o) - o - 1).Where(x => x.Kind == TokenKind.Word && !x.Is("ASC") && !x.Is("DESC")).ToList();
                        if (cols.Count == 1 && cols[0].Text == identity) continue;
                        sb.Append("UNIQUE ");
                        i += 2;
                    }
                    for (; i < d.Count; i++)
                    {
                        Token x = d[i];
                        if (x.Is("CLUSTERED") || x.Is("NONCLUSTERED")) continue;
                        if (x.Is("WITH") || x.Is("ON") && i + 1 < d.Count && !d[i + 1].Is("DELETE") && !d[i + 1].Is("UPDATE")) break;
                        if (x.Is("dbo") && i + 1 < d.Count && d[i + 1].IsOp(".")) { i++; continue; }
                        sb.Append(Lit(x)).Append(' ');
                    }
                }
                outDefs.Add(sb.ToString());
            }
            return "CREATE TABLE " + table + " (" + string.Join(", ", outDefs) + ")";
        }

        void AlterTable(List<Token> t, int p)
        {
            p += SchemaSkip(t, p);
            string table = Name(t[p]);
            int i = p + 1;
            if (t[i].Is("WITH")) i += 2;   // WITH CHECK / NOCHECK
            if (t[i].Is("ADD"))
            {
                i++;
                if (t[i].Is("CONSTRAINT")) i += 2;
                int forAt = t.FindIndex(i, x => x.Is("FOR"));
                if (t[i].Is("DEFAULT") && forAt > 0) { SetDefault(table, t[forAt + 1].Text, Translate(t.GetRange(i + 1, forAt - i - 1), null, null)); return; }
                if (t[i].Is("PRIMARY") || t[i].Is("FOREIGN") || t[i].Is("DEFAULT") || t[i].Is("CHECK") || t[i].Is("UNIQUE"))
                    return;   // keys and checks of an existing table: SQLite adds none; keys are kept from CREATE TABLE
                foreach (List<Token> col in SplitTop(t.GetRange(i, t.Count - i), ","))
                {
                    string create = CreateTable(new List<Token> { new Token { Kind = TokenKind.Word, Text = "x" }, new Token { Kind = TokenKind.Op, Text = "(" } }.Concat(col).Concat(new[] { new Token { Kind = TokenKind.Op, Text = ")" } }).ToList(), 0);
                    string def = create.Substring(create.IndexOf('(') + 1, create.Length - create.IndexOf('(') - 2);
                    Server.Exec(db, "ALTER TABLE " + table + " ADD COLUMN " + def);
                }
                return;
            }
            if (t[i].Is("DROP") && t[i + 1].Is("COLUMN")) { Server.Exec(db, "ALTER TABLE " + table + " DROP COLUMN " + Name(t[i + 2])); return; }
            if (t[i].Is("NOCHECK") || t[i].Is("CHECK") || t[i].Is("DROP")) return;   // constraint switches: not enforced by SQLite
            throw new SqlError(102, "Incorrect syntax near '" + t[i].Text + "'.", 15);
        }

        /// <summary>ALTER TABLE ... ADD DEFAULT ... FOR col: SQLite changes no column, so the table is rebuilt with the default.</summary>
        void SetDefault(string table, string column, string expr)
        {
            string name = table.Trim('`');
            string sql = Server.Scalar(db, "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", name) as string;
            if (sql == null) throw new SqlError(4902, "Cannot find the object \"" + name + "\" because it does not exist or you do not have permissions.");
            int at = sql.IndexOf("`" + column + "` ", StringComparison.OrdinalIgnoreCase);
            if (at < 0) throw new SqlError(1752, "Column '" + column + "' in table '" + name + "' is invalid for creating a default constraint.");
            int depth = 0, end = at;
            for (; end < sql.Length; end++)
            {
                if (sql[end] == '(') depth++;
                else if (sql[end] == ')') { if (depth == 0) break; depth--; }
                else if (sql[end] == ',' && depth == 0) break;
            }
            string def = System.Text.RegularExpressions.Regex.Replace(sql.Substring(at, end - at), @" DEFAULT \(.*\)(?= |$)", "");
            string newSql = sql.Substring(0, at) + def + " DEFAULT (" + expr + ")" + sql.Substring(end);
            List<string> indexes = new List<string>();
            using (SqliteCommand cmd = db.CreateCommand())
            {
                cmd.CommandText = "SELECT sql FROM sqlite_master WHERE type = 'index' AND tbl_name = @p0 COLLATE NOCASE AND sql IS NOT NULL";
                cmd.Parameters.AddWithValue("@p0", name);
                using (SqliteDataReader r = cmd.ExecuteReader()) while (r.Read()) indexes.Add(r.GetString(0));
            }
            string tmp = "`__rebuild_" + name + "`";
            name = (string)Server.Scalar(db, "SELECT name FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", name);
            table = "`" + name + "`";
            Server.Exec(db, "CREATE TABLE " + tmp + newSql.Substring(newSql.IndexOf(" (", StringComparison.Ordinal)));
            Server.Exec(db, "INSERT INTO " + tmp + " SELECT * FROM " + table);
            Server.Exec(db, "DROP TABLE " + table);
            Server.Exec(db, "ALTER TABLE " + tmp + " RENAME TO " + table);
            foreach (string ix in indexes) Server.Exec(db, ix);
        }

        // ---------------------------------------------------------------- queries

        ResultSet Query(List<Token> t, Dictionary<string, Variable> vars)
        {
            List<TdsType> hints = new List<TdsType>();
            ResultSet rs = new ResultSet();
            using (SqliteCommand cmd = Command(t, vars, hints))
            using (SqliteDataReader r = cmd.ExecuteReader())
            {
                int n = r.FieldCount;
                string[] decl = new string[n];
                for (int i = 0; i < n; i++)
                {
                    string name = r.GetName(i);
                    rs.Columns.Add(name.Any(c => !(char.IsLetterOrDigit(c) || c == '_' || c == ' ' || c == '#' || c == '@')) ? "" : name);
                    try { decl[i] = r.GetDataTypeName(i); } catch (Exception) { decl[i] = null; }
                }
                while (r.Read())
                {
                    object[] row = new object[n];
                    for (int i = 0; i < n; i++) row[i] = r.IsDBNull(i) ? DBNull.Value : r.GetValue(i);
                    rs.Rows.Add(row);
                }
                DataTableSchema schema = null;
                for (int i = 0; i < n; i++)
                {
                    TdsType type = i < hints.Count ? hints[i] : null;
                    if (type == null && decl[i] != null && !IsStorageClass(decl[i]))
                    {
                        type = MapType(Tokenizer.Tokenize(decl[i]));
                        if (type != null && type.Code == 0x6A)
                        {
                            if (schema == null) schema = new DataTableSchema(r);
                            string full = schema.FullType(db, i);
                            if (full != null) type = MapType(Tokenizer.Tokenize(full)) ?? type;
                        }
                    }
                    if (type == null) type = Infer(rs.Rows, i);
                    if (type.IsString || type.Code == 0xA5)
                    {
                        int max = 0;
                        foreach (object[] row in rs.Rows)
                        {
                            row[i] = type.Coerce(row[i]);
                            if (row[i] is string) max = Math.Max(max, ((string)row[i]).Length * 2);
                            if (row[i] is byte[]) max = Math.Max(max, ((byte[])row[i]).Length);
                        }
                        // String and binary columns go to the client as NVarChar or VarBinary,
                        // sized only by the longest value. A declared varchar(50) or char(10) is
                        // therefore not reported with its own type and length, as SQL Server would
                        // report it.
                        type = type.IsString ? TdsType.NVarChar(max > 8000 ? 0x10000 : 8000) : TdsType.VarBinary(max > 8000 ? 0x10000 : 8000);
                    }
                    else foreach (object[] row in rs.Rows) row[i] = type.Coerce(row[i]);
                    rs.Types.Add(type);
                }
            }
            return rs;
        }

        class DataTableSchema
        {
            readonly System.Data.DataTable table;
            public DataTableSchema(SqliteDataReader r) { try { table = r.GetSchemaTable(); } catch (Exception) { } }
            public string FullType(SqliteConnection db, int i)
            {
                if (table == null) return null;
                string t = table.Rows[i]["BaseTableName"] as string, c = table.Rows[i]["BaseColumnName"] as string;
                if (t == null || c == null) return null;
                using (SqliteCommand cmd = db.CreateCommand())
                {
                    cmd.CommandText = "SELECT type FROM pragma_table_info(@t) WHERE name = @c COLLATE NOCASE";
                    cmd.Parameters.AddWithValue("@t", t); cmd.Parameters.AddWithValue("@c", c);
                    return cmd.ExecuteScalar() as string;
                }
            }
        }

        static bool IsStorageClass(string d)
        {
            // a storage class of an expression's value, not a declared type ("INTEGER" is both and maps to int)
            return d.Equals("REAL", StringComparison.OrdinalIgnoreCase) || d.Equals("TEXT", StringComparison.OrdinalIgnoreCase) || d.Equals("BLOB", StringComparison.OrdinalIgnoreCase);
        }

        static TdsType Infer(List<object[]> rows, int i)
        {
            TdsType t = null;
            foreach (object[] row in rows)
            {
                object v = row[i];
                if (v is DBNull) continue;
                if (v is long) { long l = (long)v; t = t != null && t.Code != 0x26 ? t : (l < int.MinValue || l > int.MaxValue || t != null && t.Len == 8 ? TdsType.Int(8) : TdsType.Int(4)); }
                else if (v is double) t = t == null || t.Code == 0x26 || t.Code == 0x6D ? TdsType.Float(8) : t;
                else if (v is byte[]) t = TdsType.VarBinary(8000);
                else t = TdsType.NVarChar(8000);
                if (t.IsString) break;
            }
            return t ?? TdsType.Int(4);
        }

        object Eval(List<Token> expr, Dictionary<string, Variable> vars)
        {
            List<Token> q = new List<Token> { new Token { Kind = TokenKind.Word, Text = "SELECT" } };
            q.AddRange(expr);
            List<TdsType> hints = new List<TdsType>();
            using (SqliteCommand cmd = Command(q, vars, hints))
            {
                object v = cmd.ExecuteScalar();
                if (v == null) return DBNull.Value;
                return hints.Count > 0 && hints[0] != null ? hints[0].Coerce(v) : v;
            }
        }

        bool Truth(List<Token> cond, Dictionary<string, Variable> vars)
        {
            List<Token> e = Tokenizer.Tokenize("CASE WHEN");
            e.AddRange(cond);
            e.AddRange(Tokenizer.Tokenize("THEN 1 ELSE 0 END"));
            try { return Convert.ToInt64(Eval(e, vars)) == 1; }
            catch (SqliteException ex) { throw Translate(ex); }
        }

        SqliteCommand Command(List<Token> t, Dictionary<string, Variable> vars, List<TdsType> hints = null)
        {
            SqliteCommand cmd = db.CreateCommand();
            cmd.Transaction = tran;
            HashSet<string> used = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            cmd.CommandText = Translate(t, vars, used, hints);
            foreach (string name in used)
            {
                object v = name == "@__rowcount" ? (object)rowCount : name == "@__trancount" ? (object)(tran == null ? 0 : 1) : Var(vars, name).Value;
                cmd.Parameters.AddWithValue(name, ToSqlite(v));
            }
            return cmd;
        }

        static Variable Var(Dictionary<string, Variable> vars, string name)
        {
            Variable v;
            if (vars == null || !vars.TryGetValue(name, out v)) throw new SqlError(137, "Must declare the scalar variable \"" + name + "\".", 15);
            if (v.Type == null) v.Type = TdsType.NVarChar(8000);
            return v;
        }

        string Translate(List<Token> t, Dictionary<string, Variable> vars, HashSet<string> used, List<TdsType> hints = null)
        {
            if (hints != null && t.Count > 0 && t[0].Is("SELECT")) SelectHints(t, hints);   // the T-SQL types, before Rewrite turns them into SQLite's
            t = Rewrite(t, vars);
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < t.Count; i++)
            {
                Token x = t[i];
                Token next = i + 1 < t.Count ? t[i + 1] : null;
                Token prev = i > 0 ? t[i - 1] : null;
                string text;
                switch (x.Kind)
                {
                    case TokenKind.Var:
                        switch (x.Text.ToUpperInvariant())
                        {
                            // Both @@IDENTITY and SCOPE_IDENTITY give SQLite's last inserted rowid
                            // on the connection, which an insert into any table sets, with or
                            // without an identity column. SQL Server returns NULL when no identity
                            // value was generated.
                            case "@@IDENTITY": text = "last_insert_rowid()"; break;
                            case "@@ROWCOUNT": text = "@__rowcount"; used?.Add(text); break;
                            case "@@TRANCOUNT": text = "@__trancount"; used?.Add(text); break;
                            // @@ERROR is always 0 and @@SPID is always 51 in every session. SQL
                            // Server reports the last statement's error number and the session's
                            // own id.
                            case "@@ERROR": text = "0"; break;
                            case "@@SPID": text = "51"; break;
                            case "@@SERVERNAME": text = "'" + Environment.MachineName + "\\" + Server.InstanceName + "'"; break;
                            case "@@VERSION": text = "'Microsoft SQL Server stand-in on SQLite " + db.ServerVersion + "'"; break;
                            default:
                                Var(vars, x.Text);
                                text = x.Text; used?.Add(x.Text); break;
                        }
                        break;
                    case TokenKind.Op:
                        text = x.Text;
                        // Only a literal or a string-valued variable beside + turns it into ||.
                        // Two text columns joined with + are added as numbers by SQLite: first +
                        // last with values 'Ann' and 'Lee' gives 0, where SQL Server concatenates
                        // them.
                        if (x.Text == "+" && (IsStringy(prev, vars) || IsStringy(next, vars))) text = "||";
                        break;
                    case TokenKind.Str:
                        text = "'" + x.Text.Replace("'", "''") + "'";
                        break;
                    case TokenKind.Num:
                        text = x.Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) ? "X'" + x.Text.Substring(2) + "'" : x.Text;
                        break;
                    default:
                        if (x.Quoted) { text = Name(x); break; }
                        switch (x.Upper)
                        {
                            case "ISNULL": text = next != null && next.IsOp("(") ? "IFNULL" : x.Text; break;
                            case "SUBSTRING": text = "substr"; break;
                            case "GETDATE": case "SYSDATETIME": case "CURRENT_TIMESTAMP":
                                text = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')";
                                if (next != null && next.IsOp("(")) i += 2;
                                break;
                            case "GETUTCDATE": case "SYSUTCDATETIME":
                                text = "strftime('%Y-%m-%d %H:%M:%f','now')"; i += 2; break;
                            case "SCOPE_IDENTITY": text = "last_insert_rowid()"; i += 2; break;
                            default: text = x.Text; break;
                        }
                        break;
                }
                if (sb.Length > 0) sb.Append(' ');
                sb.Append(text);
            }
            return sb.ToString();
        }

        static bool IsStringy(Token x, Dictionary<string, Variable> vars)
        {
            if (x == null) return false;
            if (x.Kind == TokenKind.Str) return true;
            Variable v;
            return x.Kind == TokenKind.Var && vars != null && vars.TryGetValue(x.Text, out v) && (v.Value is string || v.Type != null && v.Type.IsString && v.Value is DBNull);
        }

        /// <summary>Token rewrites: schema prefixes, TOP, CONVERT/CAST types, date parts, catalog views, OBJECT_ID.</summary>
        List<Token> Rewrite(List<Token> t, Dictionary<string, Variable> vars)
        {
            List<Token> o = new List<Token>();
            List<KeyValuePair<int, string>> limits = new List<KeyValuePair<int, string>>();   // insert LIMIT before output index
            Stack<int> selectDepth = new Stack<int>();
            List<KeyValuePair<int, string>> pendingTop = new List<KeyValuePair<int, string>>(); // depth, limit
            int depth = 0;
            for (int i = 0; i < t.Count; i++)
            {
                Token x = t[i];
                if (x.IsOp("(")) depth++;
                if (x.IsOp(")") || x.IsOp(";") || x.Is("UNION") || x.Is("EXCEPT") || x.Is("INTERSECT"))
                {
                    for (int k = pendingTop.Count - 1; k >= 0; k--)
                        if (pendingTop[k].Key == depth) { o.Add(Word("LIMIT")); o.AddRange(Tokenizer.Tokenize(pendingTop[k].Value)); pendingTop.RemoveAt(k); }
                }
                if (x.IsOp(")")) depth--;
                // db..obj, db.dbo.obj, dbo.obj
                if (x.Kind == TokenKind.Word && i + 2 < t.Count && t[i + 1].IsOp(".") && t[i + 2].IsOp(".")) { i += 2; continue; }
                if (x.Kind == TokenKind.Word && i + 3 < t.Count && t[i + 1].IsOp(".") && t[i + 2].Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && t[i + 3].IsOp(".")) { i += 3; continue; }
                if (x.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && x.Kind == TokenKind.Word && i + 1 < t.Count && t[i + 1].IsOp(".")) { i++; continue; }
                if ((x.Is("sys") || x.Is("INFORMATION_SCHEMA")) && i + 2 < t.Count && t[i + 1].IsOp("."))
                {
                    o.Add(Word(Catalog(t[i + 2].Text, x.Text))); i += 2; continue;
                }
                // table hints: WITH (NOLOCK), (NOLOCK): SQLite locks by itself
                if ((x.Is("WITH") && i + 2 < t.Count && t[i + 1].IsOp("(") && TableHints.Contains(t[i + 2].Text)) || (x.IsOp("(") && i + 1 < t.Count && TableHints.Contains(t[i + 1].Text) && o.Count > 0 && o[o.Count - 1].Kind == TokenKind.Word))
                {
                    int open = x.IsOp("(") ? i : i + 1;
                    if (x.IsOp("(")) depth--;
                    i = Match(t, open);
                    continue;
                }
                if (x.Is("sysdatabases") || x.Is("sysobjects")) { o.Add(Word(Catalog(x.Text, "sys"))); continue; }
                // ORDER BY ... OFFSET n ROWS [FETCH NEXT m ROWS ONLY]: LIMIT m (or -1) OFFSET n
                if (x.Is("OFFSET"))
                {
                    int rows = i + 1;
                    while (rows < t.Count && !t[rows].Is("ROWS") && !t[rows].Is("ROW")) rows++;
                    if (rows < t.Count)
                    {
                        List<Token> skip = t.GetRange(i + 1, rows - i - 1), take = Tokenizer.Tokenize("-1");
                        i = rows;
                        if (i + 2 < t.Count && t[i + 1].Is("FETCH"))
                        {
                            int only = i + 3;
                            while (only < t.Count && !t[only].Is("ONLY")) only++;
                            take = t.GetRange(i + 3, only - i - 4);   // between NEXT|FIRST and ROWS
                            i = only;
                        }
                        o.Add(Word("LIMIT")); o.AddRange(take); o.Add(Word("OFFSET")); o.AddRange(skip);
                        continue;
                    }
                }
                if (x.Is("SELECT") && i + 1 < t.Count && t[i + 1].Is("TOP"))
                {
                    o.Add(x);
                    string n;
                    if (t[i + 2].IsOp("(")) { int c = Match(t, i + 2); n = Tokenizer.Join(t.GetRange(i + 3, c - i - 3)); i = c; }
                    else { n = t[i + 2].Text; i += 2; }
                    // PERCENT and WITH TIES are dropped, so TOP 10 PERCENT returns 10 rows and
                    // tied rows past the limit are left out. SQL Server returns a tenth of the
                    // rows and includes the ties.
                    if (i + 1 < t.Count && t[i + 1].Is("PERCENT")) i++;
                    if (i + 2 < t.Count && t[i + 1].Is("WITH") && t[i + 2].Is("TIES")) i += 2;
                    pendingTop.Add(new KeyValuePair<int, string>(depth, n));
                    continue;
                }
                if ((x.Is("CONVERT") || x.Is("TRY_CONVERT")) && i + 1 < t.Count && t[i + 1].IsOp("("))
                {
                    int c = Match(t, i + 1);
                    List<List<Token>> args = SplitTop(t.GetRange(i + 2, c - i - 2), ",");
                    List<Token> value = args[1];
                    if (args.Count > 2)
                    {   // CONVERT(varchar, date, style): the date in that style
                        value = new List<Token> { Word("DATE_STYLE"), Op("(") };
                        value.AddRange(args[1]); value.Add(Op(",")); value.AddRange(args[2]); value.Add(Op(")"));
                    }
                    List<Token> cast = new List<Token> { Word("CAST"), Op("(") };
                    cast.AddRange(value); cast.Add(Word("AS")); cast.AddRange(args[0]); cast.Add(Op(")"));
                    // CONVERT(varchar, x) with no length is not cut, while SQL Server limits it to
                    // 30 characters.
                    Token length = args[0].Count == 4 && args[0][2].Kind == TokenKind.Num && Regex(args[0][0].Text, "char") ? args[0][2] : null;
                    if (length != null)
                    {   // varchar(n) keeps n characters
                        cast.Insert(0, Op("(")); cast.Insert(0, Word("substr"));
                        cast.Add(Op(",")); cast.Add(new Token { Kind = TokenKind.Num, Text = "1" }); cast.Add(Op(",")); cast.Add(length); cast.Add(Op(")"));
                    }
                    t = t.Take(i).Concat(cast).Concat(t.Skip(c + 1)).ToList();
                    i--; continue;
                }
                if (x.Is("AS") && o.Count > 0 && IsCastAs(t, i))
                {
                    o.Add(x);
                    int c = i + 1;
                    TdsType type = MapType(new List<Token> { t[c] });
                    if (c + 1 < t.Count && t[c + 1].IsOp("(")) c = Match(t, c + 1);
                    o.Add(Word(type == null ? "TEXT" : type.Code == 0x26 || type.Code == 0x68 ? "INTEGER" : type.Code == 0x6D || type.Code == 0x6A || type.Code == 0x6E ? "REAL" : type.Code == 0xA5 ? "BLOB" : "TEXT"));
                    i = c; continue;
                }
                if ((x.Is("DATEADD") || x.Is("DATEDIFF") || x.Is("DATEPART") || x.Is("DATENAME")) && i + 2 < t.Count && t[i + 1].IsOp("("))
                {
                    o.Add(x); o.Add(t[i + 1]); o.Add(new Token { Kind = TokenKind.Str, Text = t[i + 2].Text.ToLowerInvariant() });
                    depth++;
                    i += 2; continue;
                }
                if ((x.Is("OBJECT_ID") || x.Is("DB_ID")) && i + 3 < t.Count && t[i + 2].Kind == TokenKind.Str)
                {
                    int c = Match(t, i + 1);
                    string n = t[i + 2].Text.Replace("[", "").Replace("]", "");
                    n = n.Substring(n.LastIndexOf('.') + 1);
                    // Any second argument is skipped along with the parentheses, so
                    // OBJECT_ID(name, 'U') finds the object whatever its type. SQL Server returns
                    // NULL when the type does not match.
                    object id = x.Is("DB_ID") ? (server.DatabaseFile(n) == null ? null : (object)(server.Databases().FindIndex(d => d[0].Equals(n, StringComparison.OrdinalIgnoreCase)) + 1)) : ObjectId(n);
                    o.Add(id == null ? Word("NULL") : new Token { Kind = TokenKind.Num, Text = id.ToString() });
                    i = c; continue;
                }
                o.Add(x);
            }
            for (int k = pendingTop.Count - 1; k >= 0; k--) { o.Add(Word("LIMIT")); o.AddRange(Tokenizer.Tokenize(pendingTop[k].Value)); }
            return o;
        }

        static readonly HashSet<string> TableHints = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "NOWAIT", "TABLOCK", "TABLOCKX", "READPAST", "XLOCK", "PAGLOCK", "READCOMMITTED", "SERIALIZABLE" };

        static bool IsCastAs(List<Token> t, int asIndex)
        {
            int depth = 0;
            for (int j = asIndex - 1; j >= 0; j--)
            {
                if (t[j].IsOp(")")) depth++;
                else if (t[j].IsOp("(")) { if (depth == 0) return j > 0 && (t[j - 1].Is("CAST") || t[j - 1].Is("TRY_CAST")); depth--; }
            }
            return false;
        }

        object ObjectId(string name)
        {
            object rowid = Server.Scalar(db, "SELECT rowid FROM sqlite_master WHERE name = @p0 COLLATE NOCASE", name);
            if (rowid != null) return Convert.ToInt64(rowid);
            rowid = Server.Scalar(db, "SELECT rowid FROM __procedures WHERE name = @p0", name);
            return rowid == null ? null : (object)(100000 + Convert.ToInt64(rowid));
        }

        /// <summary>Fills a temporary table that stands for a catalog view and returns its name.</summary>
        string Catalog(string view, string schema)
        {
            string v = view.ToLowerInvariant();
            if (v == "databases" || v == "sysdatabases")
            {
                Server.Exec(db, "CREATE TEMP TABLE IF NOT EXISTS __databases (name TEXT COLLATE NOCASE, database_id INTEGER, dbid INTEGER, filename TEXT, crdate TEXT, state INTEGER)");
                Server.Exec(db, "DELETE FROM temp.__databases");
                int id = 1;
                foreach (string[] d in server.Databases()) Server.Exec(db, "INSERT INTO temp.__databases VALUES (@p0, @p1, @p1, @p2, @p3, 0)", d[0], id++, d[1], d[2]);
                return "temp.__databases";
            }
            Server.Exec(db, "CREATE TEMP TABLE IF NOT EXISTS __objects (name TEXT COLLATE NOCASE, object_id INTEGER, id INTEGER, type TEXT, xtype TEXT, type_desc TEXT, TABLE_NAME TEXT COLLATE NOCASE, TABLE_TYPE TEXT, ROUTINE_NAME TEXT COLLATE NOCASE, ROUTINE_TYPE TEXT, TABLE_SCHEMA TEXT, schema_id INTEGER)");
            Server.Exec(db, "DELETE FROM temp.__objects");
            Server.Exec(db, "INSERT INTO temp.__objects SELECT name, rowid, rowid, CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'IX' END, CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'IX' END, CASE type WHEN 'table' THEN 'USER_TABLE' WHEN 'view' THEN 'VIEW' ELSE 'INDEX' END, name, CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END, NULL, NULL, 'dbo', 1 FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%' AND name <> '__procedures'");
            Server.Exec(db, "INSERT INTO temp.__objects SELECT name, 100000 + rowid, 100000 + rowid, 'P', 'P', 'SQL_STORED_PROCEDURE', NULL, NULL, name, 'PROCEDURE', 'dbo', 1 FROM __procedures");
            switch (v)
            {
                case "tables": return "(SELECT * FROM temp.__objects WHERE type = 'U')";
                case "procedures": case "routines": return "(SELECT * FROM temp.__objects WHERE type = 'P')";
                case "views": return "(SELECT * FROM temp.__objects WHERE type = 'V')";
                case "columns":
                    Server.Exec(db, "CREATE TEMP TABLE IF NOT EXISTS __columns (TABLE_NAME TEXT COLLATE NOCASE, COLUMN_NAME TEXT COLLATE NOCASE, DATA_TYPE TEXT, ORDINAL_POSITION INTEGER, name TEXT COLLATE NOCASE, object_id INTEGER)");
                    Server.Exec(db, "DELETE FROM temp.__columns");
                    Server.Exec(db, "INSERT INTO temp.__columns SELECT m.name, c.name, c.type, c.cid + 1, c.name, m.rowid FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type = 'table' AND m.name NOT LIKE 'sqlite%' AND m.name <> '__procedures'");
                    return "temp.__columns";
                default: return "temp.__objects";
            }
        }

        /// <summary>Column types that the statement itself gives (CAST, CONVERT, COUNT, SCOPE_IDENTITY, MAX/MIN of a column), by select item.</summary>
        void SelectHints(List<Token> t, List<TdsType> hints)
        {
            int from = FindTop(t, 1, "FROM");
            int end = from < 0 ? t.Count : from;
            foreach (int lim in new[] { FindTop(t, 1, "WHERE"), FindTop(t, 1, "ORDER") }) if (lim >= 0 && lim < end) end = lim;
            int start = t.Count > 1 && t[1].Is("DISTINCT") ? 2 : 1;
            if (start + 1 < t.Count && t[start].Is("TOP"))
            {
                start = t[start + 1].IsOp("(") ? Match(t, start + 1) + 1 : start + 2;
                if (start < t.Count && t[start].Is("PERCENT")) start++;
                if (start + 1 < t.Count && t[start].Is("WITH") && t[start + 1].Is("TIES")) start += 2;
            }
            if (end <= start) return;
            foreach (List<Token> item in SplitTop(t.GetRange(start, end - start), ","))
            {
                List<Token> e = item;
                int asAt = FindTop(e, 0, "AS");
                if (asAt > 0) e = e.GetRange(0, asAt);
                TdsType h = null;
                if (e.Count > 0 && (e[0].Is("COUNT")) && e.Count == 4) h = TdsType.Int(4);
                else if (e.Count > 0 && e[0].Is("COUNT_BIG")) h = TdsType.Int(8);
                else if (e.Count > 0 && (e[0].Is("DATEADD") || e[0].Is("GETDATE") || e[0].Is("GETUTCDATE") || e[0].Is("SYSDATETIME"))) h = TdsType.DateTime;
                else if (e.Count == 3 && e[0].Is("SCOPE_IDENTITY") || e.Count == 1 && e[0].Text.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase)) h = TdsType.Decimal(38, 0);
                else if (e.Count > 3 && e[0].Is("CAST") && e[e.Count - 1].IsOp(")") && Match(e, 1) == e.Count - 1)
                {
                    int a = FindTop(e.GetRange(2, e.Count - 3), 0, "AS");
                    if (a >= 0) h = MapType(e.GetRange(a + 3, e.Count - a - 4));
                }
                else if (e.Count > 3 && (e[0].Is("CONVERT") || e[0].Is("TRY_CONVERT")) && e[1].IsOp("(") && Match(e, 1) == e.Count - 1)
                    h = MapType(SplitTop(e.GetRange(2, e.Count - 3), ",")[0]);
                else if (e.Count > 3 && (e[0].Is("MAX") || e[0].Is("MIN")) && e[1].IsOp("(") && Match(e, 1) == e.Count - 1 && e.Skip(2).Take(e.Count - 3).All(x => x.Kind == TokenKind.Word || x.IsOp(".")))
                    h = ColumnType(t, e[e.Count - 2].Text);
                hints.Add(h);
            }
        }

        /// <summary>The declared type of a column of a table that the query reads FROM or JOINs, or null.</summary>
        TdsType ColumnType(List<Token> t, string column)
        {
            for (int i = 0; i + 1 < t.Count; i++)
            {
                if (!t[i].Is("FROM") && !t[i].Is("JOIN")) continue;
                Token table = t[i + 1 + SchemaSkip(t, i + 1)];
                string type = table.Kind == TokenKind.Word ? Server.Scalar(db, "SELECT type FROM pragma_table_info(@p0) WHERE name = @p1 COLLATE NOCASE", table.Text, column) as string : null;
                if (type != null) return MapType(Tokenizer.Tokenize(type));
            }
            return null;
        }

        // ---------------------------------------------------------------- helpers

        static string Lit(Token x)
        {
            return x.Kind == TokenKind.Str ? "'" + x.Text.Replace("'", "''") + "'" : x.Quoted ? Name(x) : x.Text;
        }

        static Token Word(string s) { return new Token { Kind = TokenKind.Word, Text = s }; }
        static Token Op(string s) { return new Token { Kind = TokenKind.Op, Text = s }; }

        static string Name(Token x)
        {
            return "`" + x.Text.Replace("`", "``") + "`";   // not "x": SQLite reads an unknown "x" as a string
        }

        static string StripSchema(string name)
        {
            name = name.Replace("[", "").Replace("]", "");
            return name.Substring(name.LastIndexOf('.') + 1);
        }

        static int SchemaSkip(List<Token> t, int p)
        {
            int skip = 0;
            while (p + skip + 1 < t.Count && t[p + skip + 1].IsOp(".")) skip += 2;
            return skip;
        }

        static bool Regex(string s, string pattern) { return System.Text.RegularExpressions.Regex.IsMatch(s, pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase); }

        internal static int Match(List<Token> t, int open)
        {
            int depth = 0;
            for (int i = open; i < t.Count; i++)
            {
                if (t[i].IsOp("(")) depth++;
                else if (t[i].IsOp(")") && --depth == 0) return i;
            }
            throw new SqlError(102, "Incorrect syntax: missing ')'.", 15);
        }

        internal static int FindTop(List<Token> t, int start, string kw)
        {
            int depth = 0;
            for (int i = start; i < t.Count; i++)
            {
                if (t[i].IsOp("(")) depth++;
                else if (t[i].IsOp(")")) depth--;
                else if (depth == 0 && t[i].Is(kw)) return i;
            }
            return -1;
        }

        internal static List<List<Token>> SplitTop(List<Token> t, string sep)
        {
            List<List<Token>> parts = new List<List<Token>>();
            List<Token> cur = new List<Token>();
            int depth = 0;
            foreach (Token x in t)
            {
                if (x.IsOp("(")) depth++;
                else if (x.IsOp(")")) depth--;
                if (depth == 0 && x.IsOp(sep)) { parts.Add(cur); cur = new List<Token>(); continue; }
                cur.Add(x);
            }
            if (cur.Count > 0) parts.Add(cur);
            return parts;
        }

        /// <summary>Maps a T-SQL type name (with its length) to the TDS type that the client reads.</summary>
        internal static TdsType MapType(List<Token> type)
        {
            if (type == null || type.Count == 0) return null;
            string n = type[0].Text.ToLowerInvariant();
            List<int> args = type.Where(x => x.Kind == TokenKind.Num).Select(x => int.Parse(x.Text, CultureInfo.InvariantCulture)).ToList();
            switch (n)
            {
                case "bigint": return TdsType.Int(8);
                case "int": case "integer": return TdsType.Int(4);
                case "smallint": return TdsType.Int(2);
                case "tinyint": return TdsType.Int(1);
                case "bit": return TdsType.Bit;
                case "float": case "double": return TdsType.Float(8);
                case "real": return TdsType.Float(4);
                case "money": case "smallmoney": return TdsType.Money;
                case "decimal": case "numeric": return TdsType.Decimal(args.Count > 0 ? args[0] : 18, args.Count > 1 ? args[1] : 0);
                case "datetime": case "smalldatetime": case "date": case "datetime2": case "datetimeoffset": case "time": return TdsType.DateTime;
                case "uniqueidentifier": return TdsType.Guid;
                case "varbinary": case "binary": case "image": case "timestamp": case "rowversion": case "blob": return TdsType.VarBinary(8000);
                case "char": case "varchar": case "nchar": case "nvarchar": case "text": case "ntext": case "xml": case "sysname": return TdsType.NVarChar(8000);
                default: return null;
            }
        }

        static readonly string[] DateFormats = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd" };

        internal static string Format(DateTime d) { return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture); }

        static DateTime ParseDate(object v)
        {
            if (v is DateTime) return (DateTime)v;
            DateTime d;
            string s = Convert.ToString(v, CultureInfo.InvariantCulture);
            if (DateTime.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return d;
            return DateTime.Parse(s, CultureInfo.InvariantCulture);
        }

        internal static string ToText(object v)
        {
            if (v == null || v is DBNull) return null;
            if (v is DateTime) return Format((DateTime)v);
            if (v is bool) return (bool)v ? "1" : "0";
            if (v is double) return ((double)v).ToString("R", CultureInfo.InvariantCulture);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        static object ToSqlite(object v)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (v is bool) return (bool)v ? 1L : 0L;
            if (v is DateTime) return Format((DateTime)v);
            if (v is decimal) return (double)(decimal)v;
            if (v is Guid) return v.ToString().ToUpperInvariant();
            if (v is int || v is short || v is byte) return Convert.ToInt64(v);
            return v;
        }

        static void RegisterFunctions(SqliteConnection c)
        {
            c.CreateFunction("LEN", (string s) => s == null ? (long?)null : s.TrimEnd(' ').Length);
            // Every string counts 2 bytes per character, as nvarchar does. SQL Server gives 1 byte
            // per character for varchar values.
            c.CreateFunction("DATALENGTH", (object s) => s == null ? (long?)null : s is byte[] ? ((byte[])s).Length : Convert.ToString(s, CultureInfo.InvariantCulture).Length * 2);
            // CHARINDEX is registered with two parameters only, so the start-position form
            // CHARINDEX(find, s, start) is not available. Matching also always ignores case,
            // whatever the collation.
            c.CreateFunction("CHARINDEX", (string find, string s) => find == null || s == null ? (long?)null : s.IndexOf(find, StringComparison.OrdinalIgnoreCase) + 1);
            c.CreateFunction("LEFT", (string s, long n) => s == null ? null : s.Substring(0, (int)Math.Min(n, s.Length)));
            c.CreateFunction("RIGHT", (string s, long n) => s == null ? null : s.Substring(s.Length - (int)Math.Min(n, s.Length)));
            c.CreateFunction("NEWID", () => Guid.NewGuid().ToString().ToUpperInvariant(), false);
            c.CreateFunction("ISNUMERIC", (object s) => { double d; return s != null && double.TryParse(Convert.ToString(s, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, out d) ? 1L : 0L; });
            c.CreateFunction("DATEADD", (string part, long n, object d) => d == null ? null : Format(AddPart(ParseDate(d), part, n)));
            c.CreateFunction("DATEDIFF", (string part, object a, object b) => a == null || b == null ? (long?)null : Diff(part, ParseDate(a), ParseDate(b)));
            c.CreateFunction("DATEPART", (string part, object d) => d == null ? (long?)null : Part(part, ParseDate(d)));
            c.CreateFunction("DATE_STYLE", (object d, long style) =>
            {
                DateTime v;
                if (d == null || !DateTime.TryParseExact(Convert.ToString(d, CultureInfo.InvariantCulture), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out v)) return d;
                string f;
                switch (style)
                {
                    case 1: f = "MM/dd/yy"; break;
                    case 3: f = "dd/MM/yy"; break;
                    case 23: f = "yyyy-MM-dd"; break;
                    case 101: f = "MM/dd/yyyy"; break;
                    case 103: f = "dd/MM/yyyy"; break;
                    case 104: f = "dd.MM.yyyy"; break;
                    case 105: f = "dd-MM-yyyy"; break;
                    case 108: f = "HH:mm:ss"; break;
                    case 110: f = "MM-dd-yyyy"; break;
                    case 111: f = "yyyy/MM/dd"; break;
                    case 112: f = "yyyyMMdd"; break;
                    case 120: f = "yyyy-MM-dd HH:mm:ss"; break;
                    case 126: f = "yyyy-MM-ddTHH:mm:ss.fff"; break;
                    default: f = "yyyy-MM-dd HH:mm:ss.fff"; break;
                }
                return v.ToString(f, CultureInfo.InvariantCulture);
            });
            c.CreateFunction("YEAR", (object d) => d == null ? (long?)null : ParseDate(d).Year);
            c.CreateFunction("MONTH", (object d) => d == null ? (long?)null : ParseDate(d).Month);
            c.CreateFunction("DAY", (object d) => d == null ? (long?)null : ParseDate(d).Day);
        }

        static string PartName(string p)
        {
            switch (p) { case "yy": case "yyyy": return "year"; case "mm": case "m": return "month"; case "dd": case "d": return "day"; case "hh": return "hour"; case "mi": case "n": return "minute"; case "ss": case "s": return "second"; case "ms": return "millisecond"; case "wk": case "ww": return "week"; default: return p; }
        }

        static DateTime AddPart(DateTime d, string part, long n)
        {
            switch (PartName(part))
            {
                case "year": return d.AddYears((int)n);
                case "month": return d.AddMonths((int)n);
                case "week": return d.AddDays(7 * n);
                case "hour": return d.AddHours(n);
                case "minute": return d.AddMinutes(n);
                case "second": return d.AddSeconds(n);
                case "millisecond": return d.AddMilliseconds(n);
                // Parts with no case here, such as quarter, add days: DATEADD(quarter, 1, d) moves
                // one day, not three months as in SQL Server.
                default: return d.AddDays(n);
            }
        }

        static long Diff(string part, DateTime a, DateTime b)
        {
            switch (PartName(part))
            {
                case "year": return b.Year - a.Year;
                case "month": return (b.Year - a.Year) * 12 + b.Month - a.Month;
                // This counts whole 7-day spans between the dates, so Saturday to the next Sunday
                // gives 0. SQL Server counts the Sunday boundaries crossed and gives 1.
                case "week": return (long)Math.Floor((b.Date - a.Date).TotalDays / 7);
                case "hour": return (long)(new DateTime(b.Year, b.Month, b.Day, b.Hour, 0, 0) - new DateTime(a.Year, a.Month, a.Day, a.Hour, 0, 0)).TotalHours;
                case "minute": return (long)Math.Round((b.AddSeconds(-b.Second) - a.AddSeconds(-a.Second)).TotalMinutes - ((b.Millisecond - a.Millisecond) / 60000.0));
                case "second": return (long)(b.AddMilliseconds(-b.Millisecond) - a.AddMilliseconds(-a.Millisecond)).TotalSeconds;
                case "millisecond": return (long)(b - a).TotalMilliseconds;
                default: return (long)(b.Date - a.Date).TotalDays;
            }
        }

        static long Part(string part, DateTime d)
        {
            switch (PartName(part))
            {
                case "year": return d.Year;
                case "month": return d.Month;
                case "hour": return d.Hour;
                case "minute": return d.Minute;
                case "second": return d.Second;
                case "weekday": case "dw": return (int)d.DayOfWeek + 1;
                case "dayofyear": case "dy": return d.DayOfYear;
                // DATEPART(wk, d) reaches this default and returns the day of the month, not SQL
                // Server's week number. Quarter and millisecond fall through the same way.
                default: return d.Day;
            }
        }
    }

    /// <summary>Splits T-SQL text into tokens; comments are dropped.</summary>
    static class Tokenizer
    {
        public static List<Token> Tokenize(string s)
        {
            List<Token> list = new List<Token>();
            int i = 0;
            while (i < s.Length)
            {
                char c = s[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { while (i < s.Length && s[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < s.Length && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2, StringComparison.Ordinal); i = e < 0 ? s.Length : e + 2; continue; }
                if (c == '\'' || (c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\'')
                {
                    if (c != '\'') i++;
                    StringBuilder sb = new StringBuilder();
                    i++;
                    while (i < s.Length)
                    {
                        if (s[i] == '\'') { if (i + 1 < s.Length && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
                        sb.Append(s[i++]);
                    }
                    list.Add(new Token { Kind = TokenKind.Str, Text = sb.ToString() });
                    continue;
                }
                // Double-quoted text is always an identifier, as with QUOTED_IDENTIFIER ON. SET
                // QUOTED_IDENTIFIER OFF has no effect, so "abc" never becomes a string literal as
                // it would in SQL Server.
                if (c == '[' || c == '"')
                {
                    char end = c == '[' ? ']' : '"';
                    StringBuilder sb = new StringBuilder();
                    i++;
                    while (i < s.Length)
                    {
                        if (s[i] == end) { if (i + 1 < s.Length && s[i + 1] == end) { sb.Append(end); i += 2; continue; } i++; break; }
                        sb.Append(s[i++]);
                    }
                    list.Add(new Token { Kind = TokenKind.Word, Text = sb.ToString(), Quoted = true });
                    continue;
                }
                if (char.IsDigit(c) || c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1]))
                {
                    int st = i;
                    if (c == '0' && i + 1 < s.Length && (s[i + 1] == 'x' || s[i + 1] == 'X')) { i += 2; while (i < s.Length && Uri.IsHexDigit(s[i])) i++; }
                    else
                    {
                        while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                        if (i < s.Length && (s[i] == 'e' || s[i] == 'E') && i + 1 < s.Length && (char.IsDigit(s[i + 1]) || s[i + 1] == '-' || s[i + 1] == '+')) { i += 2; while (i < s.Length && char.IsDigit(s[i])) i++; }
                    }
                    list.Add(new Token { Kind = TokenKind.Num, Text = s.Substring(st, i - st) });
                    continue;
                }
                // A # name is an ordinary identifier here, so CREATE TABLE #t makes a lasting
                // table in the database file that every session sees. In SQL Server it would be a
                // session-local temporary table, dropped at disconnect.
                if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
                {
                    int st = i;
                    i++;
                    while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                    list.Add(new Token { Kind = c == '@' ? TokenKind.Var : TokenKind.Word, Text = s.Substring(st, i - st) });
                    continue;
                }
                string two = i + 1 < s.Length ? s.Substring(i, 2) : null;
                if (two == "<>" || two == "!=" || two == "<=" || two == ">=" || two == "!<" || two == "!>" || two == "||")
                {
                    list.Add(new Token { Kind = TokenKind.Op, Text = two == "!<" ? ">=" : two == "!>" ? "<=" : two }); i += 2; continue;
                }
                list.Add(new Token { Kind = TokenKind.Op, Text = c.ToString() });
                i++;
            }
            return list;
        }

        public static string Join(List<Token> t, Func<Token, string> quotedName = null)
        {
            StringBuilder sb = new StringBuilder();
            foreach (Token x in t)
            {
                if (sb.Length > 0) sb.Append(' ');
                switch (x.Kind)
                {
                    case TokenKind.Str: sb.Append("N'").Append(x.Text.Replace("'", "''")).Append('\''); break;
                    case TokenKind.Word: sb.Append(x.Quoted ? (quotedName != null ? quotedName(x) : "[" + x.Text.Replace("]", "]]") + "]") : x.Text); break;
                    default: sb.Append(x.Text); break;
                }
            }
            return sb.ToString();
        }
    }

    /// <summary>Builds the statement tree of a batch or a procedure body.</summary>
    class Parser
    {
        static readonly HashSet<string> Starters = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "SELECT", "INSERT", "UPDATE", "DELETE", "IF", "ELSE", "BEGIN", "END", "DECLARE", "SET", "RETURN", "EXEC", "EXECUTE",
            "CREATE", "DROP", "ALTER", "USE", "BACKUP", "RESTORE", "DBCC", "PRINT", "TRUNCATE", "WHILE", "COMMIT", "ROLLBACK",
            "RAISERROR", "THROW", "GRANT", "DENY", "REVOKE", "WITH", "GO", "RECONFIGURE"
        };
        readonly List<Token> t;
        int p;

        public Parser(List<Token> tokens) { t = tokens; }

        public List<Stmt> ParseAll()
        {
            List<Stmt> list = new List<Stmt>();
            while (true)
            {
                while (p < t.Count && t[p].IsOp(";")) p++;
                if (p >= t.Count) return list;
                list.Add(Statement());
            }
        }

        Stmt Statement()
        {
            while (p < t.Count && t[p].IsOp(";")) p++;
            if (p >= t.Count) return new Stmt { Tokens = new List<Token>() };
            Token x = t[p];
            if (x.Is("BEGIN") && !(p + 1 < t.Count && (t[p + 1].Is("TRAN") || t[p + 1].Is("TRANSACTION"))))
            {
                p++;
                bool isTry = p < t.Count && t[p].Is("TRY");
                if (isTry) p++;
                List<Stmt> block = new List<Stmt>();
                while (true)
                {
                    while (p < t.Count && t[p].IsOp(";")) p++;
                    if (p >= t.Count) break;
                    if (t[p].Is("END")) { p++; if (p < t.Count && (t[p].Is("TRY") || t[p].Is("CATCH"))) p++; break; }
                    block.Add(Statement());
                }
                if (isTry && p + 1 < t.Count && t[p].Is("BEGIN") && t[p + 1].Is("CATCH"))
                {   // errors of the TRY block go back to the client; the CATCH block is skipped
                    p += 2;
                    int depth = 1;
                    while (p < t.Count && depth > 0) { if (t[p].Is("BEGIN") || t[p].Is("CASE")) depth++; else if (t[p].Is("END")) depth--; p++; }
                    if (p < t.Count && t[p].Is("CATCH")) p++;
                }
                return new Stmt { Block = block };
            }
            if (x.Is("IF") || x.Is("WHILE"))
            {
                p++;
                List<Token> cond = Collect(true);
                Stmt s = new Stmt { Condition = cond, Loop = x.Is("WHILE"), Then = Statement() };
                int save = p;
                while (p < t.Count && t[p].IsOp(";")) p++;
                if (!s.Loop && p < t.Count && t[p].Is("ELSE")) { p++; s.Else = Statement(); }
                else p = save;
                return s;
            }
            if ((x.Is("CREATE") || x.Is("ALTER")) && p + 1 < t.Count)
            {
                int k = p + 1;
                if (t[k].Is("OR")) k += 2;
                if (t[k].Is("PROC") || t[k].Is("PROCEDURE") || t[k].Is("VIEW") || t[k].Is("FUNCTION") || t[k].Is("TRIGGER"))
                {
                    // The procedure or view takes everything to the end of the batch, and
                    // statements before it in the same batch run normally. SQL Server rejects such
                    // a batch with error 111.
                    List<Token> rest = t.GetRange(p, t.Count - p);
                    p = t.Count;
                    return new Stmt { Tokens = rest };
                }
            }
            return new Stmt { Tokens = Collect(false) };
        }

        /// <summary>Collects one statement (or an IF condition) up to the next statement keyword at the top level.</summary>
        List<Token> Collect(bool condition)
        {
            List<Token> list = new List<Token>();
            int depth = 0, caseDepth = 0;
            string kind = condition ? "IF" : t[p].Upper;
            bool sawSet = false, sawBody = false, sawMain = false;
            while (p < t.Count)
            {
                Token x = t[p];
                if (depth == 0 && caseDepth == 0 && list.Count > 0)
                {
                    if (x.IsOp(";")) break;
                    if (x.Kind == TokenKind.Word && !x.Quoted && Starters.Contains(x.Text) && !Continues(x, list, kind, ref sawSet, ref sawBody, ref sawMain)) break;
                }
                if (x.IsOp("(")) depth++;
                else if (x.IsOp(")")) depth--;
                else if (x.Is("CASE")) caseDepth++;
                else if (x.Is("END") && caseDepth > 0) caseDepth--;
                if (depth == 0 && (x.Is("VALUES") || x.Is("SELECT") && list.Count > 0)) sawBody = true;
                list.Add(x);
                p++;
            }
            return list;
        }

        bool Continues(Token x, List<Token> list, string kind, ref bool sawSet, ref bool sawBody, ref bool sawMain)
        {
            Token prev = list[list.Count - 1];
            string u = x.Upper;
            if (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT")) return true;
            if (prev.Is("ON") && (u == "DELETE" || u == "UPDATE")) return true;
            if (u == "IF" && p + 1 < t.Count && t[p + 1].Is("EXISTS") && new[] { "TABLE", "PROCEDURE", "PROC", "VIEW", "INDEX", "DATABASE", "FUNCTION", "TRIGGER", "LOGIN", "USER" }.Any(prev.Is)) return true;
            if (u == "WITH") return kind != "IF";
            if (kind == "INSERT" && u == "SELECT" && !sawBody) return true;
            if (kind == "UPDATE" && u == "SET" && !sawSet) { sawSet = true; return true; }
            if (kind == "WITH" && !sawMain && (u == "SELECT" || u == "INSERT" || u == "UPDATE" || u == "DELETE"))
            {
                sawMain = true;
                if (u != "SELECT") { return true; }
                return true;
            }
            if (kind == "WITH" && sawMain && u == "SET" && !sawSet) { sawSet = true; return true; }
            if (kind == "DELETE" && u == "DELETE") return false;
            return false;
        }
    }
}
