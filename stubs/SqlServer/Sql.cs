// Stand-in for Microsoft SQL Server (see Program.cs): reads and runs the T-SQL that eyeLog and
// the seed script send, on the stand-in's own catalog. What it cannot read is an error.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServer
{
    public enum TokenKind { Word, Quoted, String, Number, Variable, Symbol, End }

    public class Token
    {
        public TokenKind Kind;
        public string Text;
        public bool Unicode;
        public int Start;
        public int End;

        public bool Is(string word)
        {
            return (Kind == TokenKind.Word || Kind == TokenKind.Symbol) && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase);
        }

        public bool IsName { get { return Kind == TokenKind.Word || Kind == TokenKind.Quoted; } }
    }

    public static class Lexer
    {
        public static List<Token> Tokenize(string sql)
        {
            List<Token> tokens = new List<Token>();
            int i = 0;
            while (true)
            {
                while (i < sql.Length && char.IsWhiteSpace(sql[i]))
                    i++;
                if (i + 1 < sql.Length && sql[i] == '-' && sql[i + 1] == '-')
                {
                    while (i < sql.Length && sql[i] != '\n')
                        i++;
                    continue;
                }
                if (i + 1 < sql.Length && sql[i] == '/' && sql[i + 1] == '*')
                {
                    int close = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    i = close < 0 ? sql.Length : close + 2;
                    continue;
                }
                Token t = new Token { Start = i };
                if (i >= sql.Length)
                {
                    t.Kind = TokenKind.End;
                    t.Text = "";
                    t.End = i;
                    tokens.Add(t);
                    return tokens;
                }
                char c = sql[i];
                if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\''))
                {
                    t.Kind = TokenKind.String;
                    t.Unicode = c != '\'';
                    i += t.Unicode ? 2 : 1;
                    StringBuilder sb = new StringBuilder();
                    while (true)
                    {
                        if (i >= sql.Length)
                            throw new SqlError(105, "Unclosed quotation mark after the character string '" + sb + "'.", 15);
                        if (sql[i] == '\'' && i + 1 < sql.Length && sql[i + 1] == '\'')
                        {
                            sb.Append('\'');
                            i += 2;
                        }
                        else if (sql[i] == '\'')
                        {
                            i++;
                            break;
                        }
                        else
                            sb.Append(sql[i++]);
                    }
                    t.Text = sb.ToString();
                }
                else if (c == '[')
                {
                    // The name ends at the first ], so a doubled ]] inside brackets is not read as
                    // one ], unlike SQL Server.
                    int close = sql.IndexOf(']', i);
                    if (close < 0)
                        throw new SqlError(105, "Unclosed quotation mark after the character string '" + sql.Substring(i) + "'.", 15);
                    t.Kind = TokenKind.Quoted;
                    t.Text = sql.Substring(i + 1, close - i - 1);
                    i = close + 1;
                }
                else if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    int start = i;
                    while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$'))
                        i++;
                    t.Text = sql.Substring(start, i - start);
                    t.Kind = c == '@' ? TokenKind.Variable : TokenKind.Word;
                }
                else if (char.IsDigit(c))
                {
                    // Only digits are taken, so 1.5 lexes as 1, a dot symbol and 5, where SQL
                    // Server reads one decimal constant.
                    int start = i;
                    while (i < sql.Length && char.IsDigit(sql[i]))
                        i++;
                    t.Kind = TokenKind.Number;
                    t.Text = sql.Substring(start, i - start);
                }
                else
                {
                    t.Kind = TokenKind.Symbol;
                    string two = i + 1 < sql.Length ? sql.Substring(i, 2) : "";
                    t.Text = two == "<>" || two == "!=" || two == "<=" || two == ">=" ? two : c.ToString();
                    i += t.Text.Length;
                }
                t.End = i;
                tokens.Add(t);
            }
        }
    }

    /// <summary>One row of each table in a FROM list, seen by the expressions of a query.</summary>
    public class Scope
    {
        public Session Session;
        public Scope Outer;
        public List<string> Aliases = new List<string>();
        public List<VTable> Tables = new List<VTable>();
        public List<object[]> Rows = new List<object[]>();

        /// <summary>Finds the table and column index a column name stands for.</summary>
        public bool Resolve(string qualifier, string name, out VTable table, out object[] row, out int index)
        {
            for (Scope s = this; s != null; s = s.Outer)
            {
                int found = -1;
                index = -1;
                for (int i = 0; i < s.Tables.Count; i++)
                {
                    if (qualifier != null && !string.Equals(qualifier, s.Aliases[i], StringComparison.OrdinalIgnoreCase))
                        continue;
                    int c = s.Tables[i].IndexOf(name);
                    if (c < 0)
                        continue;
                    if (found >= 0)
                        throw new SqlError(209, string.Format("Ambiguous column name '{0}'.", name));
                    found = i;
                    index = c;
                }
                if (found >= 0)
                {
                    table = s.Tables[found];
                    row = s.Rows[found];
                    return true;
                }
            }
            throw new SqlError(207, string.Format("Invalid column name '{0}'.", name));
        }
    }

    public abstract class Expr
    {
        public abstract object Eval(Scope scope);
        public abstract SqlType Type(Scope scope);
        public virtual string Name { get { return ""; } }

        public static bool Truthy(object value) { return value is bool && (bool)value; }

        public static int Compare(object a, object b)
        {
            // If either side is a string, both sides are compared as trimmed text, so '010' = 10
            // is false here. SQL Server converts the string to int by type precedence and finds
            // the two equal.
            if (a is string || b is string)
                return string.Compare(Convert.ToString(a).TrimEnd(), Convert.ToString(b).TrimEnd(), StringComparison.OrdinalIgnoreCase);
            return Convert.ToInt64(a).CompareTo(Convert.ToInt64(b));
        }
    }

    public class Literal : Expr
    {
        public object Value;
        public SqlType ValueType;

        public override object Eval(Scope scope) { return Value; }
        public override SqlType Type(Scope scope) { return ValueType; }
    }

    public class Variable : Expr
    {
        public string VariableName;

        public override object Eval(Scope scope)
        {
            object value;
            if (!scope.Session.Variables.TryGetValue(VariableName, out value))
                throw new SqlError(137, string.Format("Must declare the scalar variable \"{0}\".", VariableName), 15);
            return value;
        }

        /// <summary>
        /// The type follows the variable's current value, not its declared type as in SQL Server;
        /// null or any non-string value counts as int.
        /// </summary>
        public override SqlType Type(Scope scope)
        {
            object value = Eval(scope);
            return value is string ? new SqlType("nvarchar", 4000) : SqlType.Int;
        }
    }

    public class ColumnRef : Expr
    {
        public string Qualifier;
        public string Column;

        public override object Eval(Scope scope)
        {
            VTable table; object[] row; int index;
            scope.Resolve(Qualifier, Column, out table, out row, out index);
            return row[index];
        }

        public override SqlType Type(Scope scope)
        {
            VTable table; object[] row; int index;
            scope.Resolve(Qualifier, Column, out table, out row, out index);
            return table.Types[index];
        }

        public override string Name { get { return Column; } }
    }

    public class Binary : Expr
    {
        public string Op;
        public Expr Left, Right;

        public override object Eval(Scope scope)
        {
            object l = Left.Eval(scope);
            if (Op == "AND" && l is bool && !(bool)l)
                return false;
            if (Op == "OR" && Truthy(l))
                return true;
            object r = Right.Eval(scope);
            switch (Op)
            {
                case "AND":
                    return Truthy(l) && Truthy(r) ? (object)true : l is bool && r is bool ? (object)false : null;
                case "OR":
                    return Truthy(r) ? (object)true : l is bool && r is bool ? (object)false : null;
            }
            if (l == null || r == null)
                return null;
            switch (Op)
            {
                case "+":
                    // A string and a number are concatenated here, so 'a' + 1 gives a1. SQL Server
                    // converts the string to int and fails.
                    if (l is string || r is string)
                        return Convert.ToString(l) + Convert.ToString(r);
                    return Convert.ToInt32(l) + Convert.ToInt32(r);
                case "=": return Compare(l, r) == 0;
                case "<>": case "!=": return Compare(l, r) != 0;
                case "<": return Compare(l, r) < 0;
                case ">": return Compare(l, r) > 0;
                case "<=": return Compare(l, r) <= 0;
                case ">=": return Compare(l, r) >= 0;
            }
            throw new SqlError(102, string.Format("Incorrect syntax near '{0}'.", Op), 15);
        }

        public override SqlType Type(Scope scope)
        {
            SqlType l = Left.Type(scope), r = Right.Type(scope);
            if (Op == "+" && (l.IsString || r.IsString))
                return new SqlType(l.Name == "nvarchar" || r.Name == "nvarchar" ? "nvarchar" : "varchar", Math.Min(l.Size + r.Size, 4000));
            return SqlType.Int;
        }
    }

    public class Not : Expr
    {
        public Expr Operand;

        public override object Eval(Scope scope)
        {
            object v = Operand.Eval(scope);
            return v is bool ? (object)!(bool)v : null;
        }

        public override SqlType Type(Scope scope) { return SqlType.Int; }
    }

    public class Like : Expr
    {
        public Expr Value, Pattern;

        public override object Eval(Scope scope)
        {
            object v = Value.Eval(scope), p = Pattern.Eval(scope);
            if (v == null || p == null)
                return null;
            StringBuilder regex = new StringBuilder("^");
            string pattern = Convert.ToString(p);
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                int close = c == '[' ? pattern.IndexOf(']', i + 1) : -1;
                if (c == '%')
                    regex.Append(".*");
                else if (c == '_')
                    regex.Append('.');
                else if (close > i)
                {
                    regex.Append('[').Append(pattern.Substring(i + 1, close - i - 1).Replace("\\", "\\\\")).Append(']');
                    i = close;
                }
                else
                    regex.Append(Regex.Escape(c.ToString()));
            }
            return Regex.IsMatch(Convert.ToString(v).TrimEnd(), regex.Append("$").ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }

        public override SqlType Type(Scope scope) { return SqlType.Int; }
    }

    public class InList : Expr
    {
        public Expr Value;
        public List<Expr> Items;

        public override object Eval(Scope scope)
        {
            object v = Value.Eval(scope);
            if (v == null)
                return null;
            return Items.Select(i => i.Eval(scope)).Any(i => i != null && Compare(v, i) == 0);
        }

        public override SqlType Type(Scope scope) { return SqlType.Int; }
    }

    public class IsNull : Expr
    {
        public Expr Value;

        public override object Eval(Scope scope) { return Value.Eval(scope) == null; }
        public override SqlType Type(Scope scope) { return SqlType.Int; }
    }

    public class Exists : Expr
    {
        public Select Query;

        public override object Eval(Scope scope) { return Query.Run(scope).Rows.Count > 0; }
        public override SqlType Type(Scope scope) { return SqlType.Int; }
    }

    public class Subquery : Expr
    {
        public Select Query;

        public override object Eval(Scope scope)
        {
            VTable result = Query.Run(scope);
            if (result.Rows.Count > 1)
                throw new SqlError(512, "Subquery returned more than 1 value. This is not permitted when the subquery follows =, !=, <, <= , >, >= or when the subquery is used as an expression.");
            return result.Rows.Count == 0 ? null : result.Rows[0][0];
        }

        public override SqlType Type(Scope scope) { return Query.Describe(scope).Types[0]; }
    }

    public class Function : Expr
    {
        public string FunctionName;
        public List<Expr> Args;

        private object Arg(Scope scope, int i)
        {
            return i < Args.Count ? Args[i].Eval(scope) : null;
        }

        public override object Eval(Scope scope)
        {
            DatabaseDef db = scope.Session.CurrentDatabase;
            object a = Arg(scope, 0);
            switch (FunctionName.ToUpperInvariant())
            {
                case "ISNULL":
                    return a ?? Arg(scope, 1);
                // With no argument, SCHEMA_ID gives a fixed 1 and SCHEMA_NAME and USER_NAME give
                // dbo, not the caller's own schema or user. USER_NAME shares the schema lookup,
                // though in SQL Server it takes a user id.
                case "SCHEMA_ID":
                    return Args.Count == 0 ? 1 : a == null ? null : db.SchemaId(Convert.ToString(a));
                case "SCHEMA_NAME":
                case "USER_NAME":
                    return Args.Count == 0 ? "dbo" : a == null ? null : db.SchemaName(Convert.ToInt32(a));
                // Only the first argument is read, so the type filter SQL Server's OBJECT_ID
                // accepts as a second argument is ignored.
                case "OBJECT_ID":
                    if (a == null)
                        return null;
                    string[] parts = Parser.SplitName(Convert.ToString(a));
                    DatabaseDef target = parts.Length > 2 ? scope.Session.Server.Catalog.Database(parts[parts.Length - 3]) : db;
                    string schema = parts.Length > 1 && parts[parts.Length - 2].Length > 0 ? parts[parts.Length - 2] : "dbo";
                    ObjectDef o = target == null ? null : target.Find(schema, parts[parts.Length - 1]);
                    return o == null ? null : (object)o.Id;
                case "HAS_DBACCESS":
                    return a == null || scope.Session.Server.Catalog.Database(Convert.ToString(a)) == null ? null : (object)1;
            }
            throw new SqlError(195, string.Format("'{0}' is not a recognized built-in function name.", FunctionName), 15);
        }

        public override SqlType Type(Scope scope)
        {
            switch (FunctionName.ToUpperInvariant())
            {
                case "ISNULL":
                    return Args[0].Type(scope);
                case "SCHEMA_NAME":
                case "USER_NAME":
                    return SqlType.SysName;
            }
            return SqlType.Int;
        }
    }

    public class Select
    {
        public List<Expr> Items = new List<Expr>();
        public List<string> Aliases = new List<string>();
        public bool Star;
        public List<string> From = new List<string>();
        public List<string> FromAliases = new List<string>();
        public Expr Where;
        public List<Expr> OrderBy = new List<Expr>();
        public List<bool> Descending = new List<bool>();
        public Session Session;

        private Scope Open(Scope outer)
        {
            Scope scope = new Scope { Session = Session, Outer = outer };
            for (int i = 0; i < From.Count; i++)
            {
                scope.Aliases.Add(FromAliases[i]);
                scope.Tables.Add(Session.Server.Catalog.SystemTable(From[i], Session.CurrentDatabase));
                scope.Rows.Add(null);
            }
            return scope;
        }

        private List<Expr> Columns(Scope scope)
        {
            if (!Star)
                return Items;
            List<Expr> columns = new List<Expr>();
            for (int i = 0; i < scope.Tables.Count; i++)
                foreach (string c in scope.Tables[i].Columns)
                    columns.Add(new ColumnRef { Qualifier = scope.Aliases[i], Column = c });
            return columns;
        }

        /// <summary>The result's columns and their types, without running the query.</summary>
        public VTable Describe(Scope outer)
        {
            Scope scope = Open(outer);
            for (int i = 0; i < scope.Tables.Count; i++)
                scope.Rows[i] = new object[scope.Tables[i].Columns.Length];
            List<Expr> columns = Columns(scope);
            return new VTable(columns.Select((c, i) => Star || Aliases[i] == null ? c.Name : Aliases[i]).ToArray(),
                columns.Select(c => c.Type(scope)).ToArray());
        }

        public VTable Run(Scope outer)
        {
            VTable result = Describe(outer);
            Scope scope = Open(outer);
            List<Expr> columns = Columns(scope);
            List<object[]> keys = new List<object[]>();
            Fill(scope, 0, columns, result, keys);
            if (OrderBy.Count > 0)
            {
                int[] order = Enumerable.Range(0, result.Rows.Count).ToArray();
                Array.Sort(order, (x, y) =>
                {
                    for (int k = 0; k < OrderBy.Count; k++)
                    {
                        object a = keys[x][k], b = keys[y][k];
                        int c = a == null ? (b == null ? 0 : -1) : b == null ? 1 : Expr.Compare(a, b);
                        if (c != 0)
                            return Descending[k] ? -c : c;
                    }
                    return x.CompareTo(y);
                });
                result.Rows = order.Select(i => result.Rows[i]).ToList();
            }
            return result;
        }

        private void Fill(Scope scope, int level, List<Expr> columns, VTable result, List<object[]> keys)
        {
            if (level < scope.Tables.Count)
            {
                foreach (object[] row in scope.Tables[level].Rows)
                {
                    scope.Rows[level] = row;
                    Fill(scope, level + 1, columns, result, keys);
                }
                return;
            }
            if (Where != null && !Expr.Truthy(Where.Eval(scope)))
                return;
            object[] values = columns.Select(c => c.Eval(scope)).ToArray();
            result.Rows.Add(values);
            // ORDER BY names a result column by its alias, or else any expression over the tables.
            keys.Add(OrderBy.Select(o =>
            {
                int index = o is ColumnRef && ((ColumnRef)o).Qualifier == null ? result.IndexOf(o.Name) : -1;
                return index >= 0 ? values[index] : o.Eval(scope);
            }).ToArray());
        }
    }
}
