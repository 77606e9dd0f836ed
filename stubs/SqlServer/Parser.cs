// Stand-in for Microsoft SQL Server (see Program.cs): reads a batch statement by statement and
// carries each out on the catalog, in the forms SQL Server accepts.
using System;
using System.Collections.Generic;
using System.Linq;

namespace SqlServer
{
    /// <summary>
    /// Parses a T-SQL batch into one closure per statement and runs each closure as soon as that
    /// statement is parsed. Statements before a syntax error have therefore already taken effect,
    /// unlike SQL Server, which compiles the whole batch first and runs none of it on a syntax
    /// error. Only a small part of T-SQL is read: SELECT over comma-listed tables without joins,
    /// grouping or TOP, IF without ELSE or BEGIN...END, EXEC, USE and a few CREATE, ALTER, DROP and
    /// ENABLE forms.
    /// </summary>
    public class Parser
    {
        private readonly Session session;
        private readonly string sql;
        private readonly List<Token> tokens;
        private int pos;

        /// <summary>Result sets of the batch, handed on as each statement runs.</summary>
        private readonly Action<VTable> output;

        public Parser(Session session, string sql, Action<VTable> output)
        {
            this.session = session;
            this.sql = sql;
            this.output = output;
            tokens = Lexer.Tokenize(sql);
        }

        /// <summary>Splits "[a].b.[c]" into its parts; "master..x" keeps an empty middle part.</summary>
        public static string[] SplitName(string name)
        {
            Parser p = new Parser(null, name, null);
            string[] parts = p.Name();
            return p.Peek.Kind == TokenKind.End ? parts : new string[] { null };
        }

        private Token Peek { get { return tokens[pos]; } }

        private Token Next() { return tokens[Math.Min(pos++, tokens.Count - 1)]; }

        private SqlError Syntax()
        {
            Token t = Peek;
            return t.Kind == TokenKind.End
                ? new SqlError(102, "Incorrect syntax near the end of the batch.", 15)
                : new SqlError(102, string.Format("Incorrect syntax near '{0}'.", t.Text), 15);
        }

        private bool Accept(string word)
        {
            if (!Peek.Is(word))
                return false;
            pos++;
            return true;
        }

        private void Expect(string word)
        {
            if (!Accept(word))
                throw Syntax();
        }

        private string Identifier()
        {
            if (!Peek.IsName)
                throw Syntax();
            return Next().Text;
        }

        private string[] Name()
        {
            List<string> parts = new List<string> { Identifier() };
            while (Accept("."))
                parts.Add(Peek.Is(".") ? "" : Identifier());
            return parts.ToArray();
        }

        /// <summary>Runs every statement of the batch in turn.</summary>
        public void Run()
        {
            while (true)
            {
                while (Accept(";")) { }
                if (Peek.Kind == TokenKind.End)
                    return;
                Statement()();
            }
        }

        private Action Statement()
        {
            int first = pos;
            Token t = Next();
            if (t.Is("SELECT"))
            {
                pos--;
                Select query = Query();
                return () => output(query.Run(null));
            }
            if (t.Is("IF"))
            {
                Expr condition = Expression();
                Action then = Statement();
                // IF takes exactly one following statement and no ELSE, whereas SQL Server also
                // accepts ELSE and a BEGIN...END block.
                return () => { if (Expr.Truthy(condition.Eval(session.RootScope))) then(); };
            }
            if (t.Is("USE"))
            {
                string name = Identifier();
                return () => session.Use(name);
            }
            if (t.Is("EXEC") || t.Is("EXECUTE"))
            {
                string procedure = Identifier();
                List<string> args = new List<string>();
                while (Peek.IsName || Peek.Kind == TokenKind.String)
                {
                    args.Add(Next().Text);
                    if (!Accept(","))
                        break;
                }
                return () => output(session.Server.Execute(procedure, args));
            }
            if (t.Is("CREATE"))
            {
                if (Accept("DATABASE"))
                {
                    string name = Identifier();
                    return () => session.Server.CreateDatabase(name);
                }
                if (Accept("SCHEMA"))
                {
                    string name = Identifier();
                    return () => Ddl.CreateSchema(session.CurrentDatabase, name);
                }
                if (Accept("TABLE"))
                {
                    string[] name = Name();
                    Expect("(");
                    List<Ddl.NewColumn> columns = Columns();
                    Expect(")");
                    return () => Ddl.CreateTable(session.CurrentDatabase, name, columns);
                }
                if (Accept("TRIGGER"))
                    return Trigger(first);
                throw Syntax();
            }
            if (t.Is("ALTER"))
            {
                Expect("TABLE");
                string[] table = Name();
                if (Accept("ADD"))
                {
                    List<Ddl.NewColumn> columns = Columns();
                    return () => Ddl.AddColumns(session.CurrentDatabase, table, columns);
                }
                Expect("DROP");
                if (Accept("CONSTRAINT"))
                {
                    string constraint = Identifier();
                    return () => Ddl.DropConstraint(session.CurrentDatabase, table, constraint);
                }
                Expect("COLUMN");
                string column = Identifier();
                // Without CONSTRAINT, the drop must name COLUMN and a single item. SQL Server
                // instead treats a bare name after DROP as a constraint and accepts a comma list.
                return () => Ddl.DropColumn(session.CurrentDatabase, table, column);
            }
            if (t.Is("DROP"))
            {
                if (Accept("TABLE"))
                {
                    string[] name = Name();
                    return () => Ddl.DropTable(session.CurrentDatabase, name);
                }
                if (Accept("SCHEMA"))
                {
                    string name = Identifier();
                    return () => Ddl.DropSchema(session.CurrentDatabase, name);
                }
                Expect("TRIGGER");
                string[] trigger = Name();
                if (Accept("ON"))
                {
                    Expect("DATABASE");
                    return () => Ddl.DropDdlTrigger(session.CurrentDatabase, trigger.Last());
                }
                return () => Ddl.DropTrigger(session.CurrentDatabase, trigger);
            }
            if (t.Is("ENABLE"))
            {
                Expect("TRIGGER");
                string name = Identifier();
                Expect("ON");
                Expect("DATABASE");
                return () => Ddl.EnableDdlTrigger(session.CurrentDatabase, name);
            }
            pos--;
            throw Syntax();
        }

        /// <summary>CREATE TRIGGER, which takes the rest of the batch as its body.</summary>
        private Action Trigger(int first)
        {
            string[] name = Name();
            Expect("ON");
            bool database = Accept("DATABASE");
            string[] table = database ? null : Name();
            if (!Accept("AFTER"))
                Expect("FOR");
            List<string> events = new List<string> { Identifier() };
            while (Accept(","))
                events.Add(Identifier());
            Token asToken = Peek;
            Expect("AS");
            if (Peek.Kind == TokenKind.End)
                throw Syntax();
            string body = sql.Substring(asToken.End);
            pos = tokens.Count - 1;
            if (first != 0)
                throw new SqlError(111, "'CREATE TRIGGER' must be the first statement in a query batch.", 15);
            if (database)
                return () => Ddl.CreateDdlTrigger(session.CurrentDatabase, name.Last(), events, body);
            return () => Ddl.CreateTrigger(session.CurrentDatabase, name.Last(), table, events, body);
        }

        private List<Ddl.NewColumn> Columns()
        {
            List<Ddl.NewColumn> columns = new List<Ddl.NewColumn> { Column() };
            while (Accept(","))
                columns.Add(Column());
            return columns;
        }

        /// <summary>A column definition: name, type, then IDENTITY, NULL, NOT NULL, PRIMARY KEY and DEFAULT in any order.</summary>
        private Ddl.NewColumn Column()
        {
            Ddl.NewColumn column = new Ddl.NewColumn { Name = Identifier(), Type = Identifier() };
            if (Accept("("))
            {
                column.Length = Accept("MAX") ? -1 : int.Parse(Number());
                if (Accept(","))
                    column.Scale = int.Parse(Number());
                Expect(")");
            }
            while (true)
            {
                if (Accept("IDENTITY"))
                {
                    Expect("(");
                    // The IDENTITY seed and increment are read and discarded, and the column is
                    // not marked as an identity, unlike SQL Server.
                    Number();
                    Expect(",");
                    Number();
                    Expect(")");
                }
                else if (Accept("NOT"))
                {
                    Expect("NULL");
                    column.Nullable = false;
                }
                else if (Accept("NULL"))
                    column.Nullable = true;
                else if (Accept("PRIMARY"))
                {
                    Expect("KEY");
                    column.Nullable = false;
                }
                else if (Accept("CONSTRAINT"))
                {
                    column.Constraint = Identifier();
                    if (!Peek.Is("DEFAULT"))
                        throw Syntax();
                }
                else if (Accept("DEFAULT"))
                {
                    int start = Peek.Start;
                    Operand();
                    column.Default = "(" + sql.Substring(start, tokens[pos - 1].End - start) + ")";
                }
                else
                    return column;
            }
        }

        private string Number()
        {
            if (Peek.Kind != TokenKind.Number)
                throw Syntax();
            return Next().Text;
        }

        private Select Query()
        {
            Expect("SELECT");
            Select query = new Select { Session = session };
            if (Accept("*"))
                query.Star = true;
            else
                do
                {
                    query.Items.Add(Expression());
                    query.Aliases.Add(Accept("AS") ? Identifier() : null);
                } while (Accept(","));
            if (Accept("FROM"))
                do
                {
                    query.From.Add(string.Join(".", Name()));
                    query.FromAliases.Add(Peek.IsName && !IsKeyword(Peek) ? Identifier() : query.From.Last().Split('.').Last());
                } while (Accept(","));
            if (Accept("WHERE"))
                query.Where = Expression();
            if (Accept("ORDER"))
            {
                Expect("BY");
                do
                {
                    query.OrderBy.Add(Expression());
                    bool descending = Accept("DESC");
                    if (!descending)
                        Accept("ASC");
                    query.Descending.Add(descending);
                } while (Accept(","));
            }
            return query;
        }

        private static readonly string[] Keywords = { "WHERE", "ORDER", "AND", "OR", "NOT", "AS", "FROM", "DROP", "IF", "SELECT", "ALTER", "CREATE", "ON", "IN", "LIKE", "IS" };

        private static bool IsKeyword(Token t)
        {
            return t.Kind == TokenKind.Word && Keywords.Contains(t.Text.ToUpperInvariant());
        }

        private Expr Expression()
        {
            Expr left = Conjunction();
            while (Accept("OR"))
                left = new Binary { Op = "OR", Left = left, Right = Conjunction() };
            return left;
        }

        private Expr Conjunction()
        {
            Expr left = Negation();
            while (Accept("AND"))
                left = new Binary { Op = "AND", Left = left, Right = Negation() };
            return left;
        }

        private Expr Negation()
        {
            if (Accept("NOT"))
                return new Not { Operand = Negation() };
            return Predicate();
        }

        private Expr Predicate()
        {
            if (Accept("EXISTS"))
            {
                Expect("(");
                Select query = Query();
                Expect(")");
                return new Exists { Query = query };
            }
            Expr left = Sum();
            string op = Peek.Text;
            if (Peek.Kind == TokenKind.Symbol && new[] { "=", "<>", "!=", "<", ">", "<=", ">=" }.Contains(op))
            {
                pos++;
                return new Binary { Op = op, Left = left, Right = Sum() };
            }
            if (Accept("IS"))
            {
                bool negate = Accept("NOT");
                Expect("NULL");
                Expr test = new IsNull { Value = left };
                return negate ? new Not { Operand = test } : test;
            }
            bool not = Accept("NOT");
            Expr result;
            if (Accept("LIKE"))
                result = new Like { Value = left, Pattern = Sum() };
            else if (Accept("IN"))
            {
                Expect("(");
                List<Expr> items = new List<Expr> { Sum() };
                while (Accept(","))
                    items.Add(Sum());
                Expect(")");
                result = new InList { Value = left, Items = items };
            }
            else if (not)
                throw Syntax();
            else
                return left;
            return not ? new Not { Operand = result } : result;
        }

        private Expr Sum()
        {
            Expr left = Operand();
            // Only + is read as a binary arithmetic operator; SQL Server's -, *, / and % are not
            // parsed here.
            while (Accept("+"))
                left = new Binary { Op = "+", Left = left, Right = Operand() };
            return left;
        }

        private Expr Operand()
        {
            Token t = Peek;
            switch (t.Kind)
            {
                case TokenKind.String:
                    pos++;
                    return new Literal { Value = t.Text, ValueType = new SqlType(t.Unicode ? "nvarchar" : "varchar", Math.Max(t.Text.Length, 1)) };
                case TokenKind.Number:
                    pos++;
                    // Integer literals must fit in int, because a larger one makes int.Parse
                    // throw. SQL Server gives such a literal a wider numeric type.
                    return new Literal { Value = int.Parse(t.Text), ValueType = SqlType.Int };
                case TokenKind.Variable:
                    pos++;
                    return new Variable { VariableName = t.Text };
            }
            if (Accept("("))
            {
                Expr inner;
                if (Peek.Is("SELECT"))
                    inner = new Subquery { Query = Query() };
                else
                    inner = Expression();
                Expect(")");
                return inner;
            }
            if (Accept("-") && Peek.Kind == TokenKind.Number)
                return new Literal { Value = -int.Parse(Next().Text), ValueType = SqlType.Int };
            if (Accept("NULL"))
                return new Literal { Value = null, ValueType = SqlType.Int };
            if (!t.IsName || IsKeyword(t))
                throw Syntax();
            pos++;
            if (t.Kind == TokenKind.Word && Accept("("))
            {
                Function f = new Function { FunctionName = t.Text, Args = new List<Expr>() };
                if (!Accept(")"))
                {
                    do
                        f.Args.Add(Expression());
                    while (Accept(","));
                    Expect(")");
                }
                return f;
            }
            if (Accept("."))
                return new ColumnRef { Qualifier = t.Text, Column = Identifier() };
            return new ColumnRef { Column = t.Text };
        }
    }
}
