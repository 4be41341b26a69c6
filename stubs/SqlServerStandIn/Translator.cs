// SQL Server stand-in (not SQL Server): rewrites the T-SQL the code sends into PostgreSQL, by
// editing the token stream that Microsoft.SqlServer.TransactSql.ScriptDom parses. Names are
// given back in the case the schema declares (see Catalog); FOR XML is taken off the query and
// built afterwards by ForXml.cs from the rows.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn
{
    class SqlError : Exception
    {
        public readonly int Number;
        public SqlError(int number, string message) : base(message) { Number = number; }
    }

    class XmlSpec
    {
        public string Mode = "RAW", ElementName, Root;
        public bool Type, Elements;
    }

    /// <summary>What SQL Server names one select-list item: Name null = take PostgreSQL's name.</summary>
    class ElemInfo { public string Name, Qualifier; public bool Star; }

    class Stmt
    {
        public string Kind = "sql"; // sql, declare, assign, exec, begin, commit, rollback, nop, nocount-on, nocount-off
        public string Sql;
        public XmlSpec Xml;
        public List<ElemInfo> Elements;
        public List<(string Name, string Alias)> Tables = new();
        public bool Ddl;
        public List<string> Targets = new();              // declare/assign: the variables set
        public string Proc;                               // exec: the procedure called
        public List<int> Used = new();                    // the variables ($n of the batch) that Sql uses, in its own order
        public List<(string Name, string Value)> Args = new(); // exec: its parameters
    }

    static class Translator
    {
        public static List<Stmt> Translate(string tsql, Catalog cat, IDictionary<string, string> vars)
        {
            var parser = new TSql160Parser(true);
            var script = parser.Parse(new StringReader(tsql), out IList<ParseError> errors) as TSqlScript;
            if (errors.Count > 0)
                throw new SqlError(102, $"Incorrect syntax near line {errors[0].Line}: {errors[0].Message}");
            var list = new List<Stmt>();
            foreach (var batch in script.Batches)
                foreach (var st in batch.Statements)
                    list.Add(TranslateStatement(st, script.ScriptTokenStream, cat, vars));
            return list;
        }

        static Stmt TranslateStatement(TSqlStatement st, IList<TSqlParserToken> tokens, Catalog cat, IDictionary<string, string> vars)
        {
            switch (st)
            {
                case BeginTransactionStatement: return new Stmt { Kind = "begin" };
                case CommitTransactionStatement: return new Stmt { Kind = "commit" };
                case RollbackTransactionStatement: return new Stmt { Kind = "rollback" };
                case PredicateSetStatement ps:
                    if (ps.Options.HasFlag(SetOptions.NoCount)) return new Stmt { Kind = ps.IsOn ? "nocount-on" : "nocount-off" };
                    return new Stmt { Kind = "nop" };
                // SET LANGUAGE, DATEFORMAT ... only change how SQL Server reads dates; PostgreSQL reads the ISO forms the code writes.
                case SetTransactionIsolationLevelStatement: case UseStatement: case SetCommandStatement: return new Stmt { Kind = "nop" };
            }
            var r = new Rewriter(tokens, cat, vars);
            var stmt = new Stmt { Ddl = st is CreateTableStatement or AlterTableStatement or DropTableStatement or CreateViewStatement };
            string Sql(TSqlFragment f) => f == null ? null : r.Emit(f.FirstTokenIndex, f.LastTokenIndex);
            switch (st)
            {
                case DeclareVariableStatement d:
                    // Variables become parameters $n; the statement sets them to their initial values.
                    stmt.Kind = "declare";
                    d.Accept(r);
                    stmt.Sql = "SELECT " + string.Join(", ", d.Declarations.Select(e => Sql(e.Value) ?? "NULL"));
                    foreach (var e in d.Declarations) { stmt.Targets.Add(e.VariableName.Value); vars[e.VariableName.Value.ToLowerInvariant()] = "$" + (vars.Count + 1); }
                    stmt.Used = r.Used;
                    return stmt;
                case SetVariableStatement sv:
                    sv.Accept(r);
                    return new Stmt { Kind = "assign", Sql = "SELECT " + Sql(sv.Expression), Targets = { sv.Variable.Name }, Used = r.Used };
                case ExecuteStatement ex when ex.ExecuteSpecification.ExecutableEntity is ExecutableProcedureReference pr:
                    ex.Accept(r);
                    stmt.Kind = "exec";
                    stmt.Proc = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value;
                    foreach (var prm in pr.Parameters) stmt.Args.Add((prm.Variable?.Name ?? "", Sql(prm.ParameterValue)));
                    stmt.Used = r.Used;
                    return stmt;
                case SelectStatement ss when First(ss.QueryExpression)?.SelectElements.FirstOrDefault() is SelectSetVariable:
                    stmt.Kind = "assign";
                    foreach (var e in First(ss.QueryExpression).SelectElements.OfType<SelectSetVariable>())
                    {
                        stmt.Targets.Add(e.Variable.Name);
                        r.Replace(e.FirstTokenIndex, e.LastTokenIndex, () => r.Emit(e.Expression.FirstTokenIndex, e.Expression.LastTokenIndex));
                    }
                    break;
            }
            if (st is SelectStatement sel)
            {
                var qe = sel.QueryExpression;
                if (qe.ForClause is XmlForClause fx)
                {
                    stmt.Xml = XmlOptions(fx);
                    r.DeleteClause(fx.FirstTokenIndex, fx.LastTokenIndex);
                }
                var qs = First(qe);
                if (qs != null)
                {
                    stmt.Elements = qs.SelectElements.Select(Describe).ToList();
                    if (qs.FromClause != null)
                        foreach (var t in qs.FromClause.TableReferences) CollectTables(t, stmt.Tables);
                    foreach (var e in qs.SelectElements.OfType<SelectScalarExpression>())
                        if (e.ColumnName?.Identifier != null) r.Aliases.Add(e.ColumnName.Identifier.FirstTokenIndex);
                }
            }
            st.Accept(r);
            stmt.Sql = r.Emit(st.FirstTokenIndex, st.LastTokenIndex);
            stmt.Used = r.Used;
            return stmt;
        }

        static QuerySpecification First(QueryExpression qe) => qe switch
        {
            QuerySpecification q => q,
            BinaryQueryExpression b => First(b.FirstQueryExpression),
            QueryParenthesisExpression p => First(p.QueryExpression),
            _ => null
        };

        static ElemInfo Describe(SelectElement e)
        {
            switch (e)
            {
                case SelectStarExpression s: return new ElemInfo { Star = true, Qualifier = s.Qualifier?.Identifiers.Last().Value };
                case SelectScalarExpression s:
                    var col = s.Expression as ColumnReferenceExpression;
                    var ids = col?.MultiPartIdentifier?.Identifiers;
                    return new ElemInfo
                    {
                        Name = s.ColumnName?.Value ?? (ids != null && ids.Count > 0 ? ids.Last().Value : ""),
                        Qualifier = ids != null && ids.Count > 1 ? ids[ids.Count - 2].Value : null
                    };
                default: return new ElemInfo { Name = "" };
            }
        }

        static void CollectTables(TableReference t, List<(string, string)> into)
        {
            switch (t)
            {
                case JoinTableReference j: CollectTables(j.FirstTableReference, into); CollectTables(j.SecondTableReference, into); break;
                case JoinParenthesisTableReference p: CollectTables(p.Join, into); break;
                case NamedTableReference n: into.Add((n.SchemaObject.BaseIdentifier.Value, n.Alias?.Value)); break;
                case TableReferenceWithAlias a: into.Add((a.Alias?.Value, a.Alias?.Value)); break;
            }
        }

        static XmlSpec XmlOptions(XmlForClause fx)
        {
            var x = new XmlSpec();
            foreach (var o in fx.Options)
            {
                var val = (o.Value as StringLiteral)?.Value;
                switch (o.OptionKind)
                {
                    case XmlForClauseOptions.Raw: x.Mode = "RAW"; x.ElementName = val ?? "row"; break;
                    case XmlForClauseOptions.Auto: x.Mode = "AUTO"; break;
                    case XmlForClauseOptions.Explicit: x.Mode = "EXPLICIT"; break;
                    case XmlForClauseOptions.Path: x.Mode = "PATH"; x.ElementName = val ?? "row"; break;
                    case XmlForClauseOptions.Type: x.Type = true; break;
                    case XmlForClauseOptions.Root: x.Root = val ?? "root"; break;
                    case XmlForClauseOptions.Elements: case XmlForClauseOptions.ElementsXsiNil: case XmlForClauseOptions.ElementsAbsent: x.Elements = true; break;
                }
            }
            return x;
        }

        static readonly Dictionary<string, string> DateParts = new(StringComparer.OrdinalIgnoreCase)
        {
            ["yy"] = "year", ["yyyy"] = "year", ["year"] = "year", ["qq"] = "quarter", ["q"] = "quarter", ["quarter"] = "quarter",
            ["mm"] = "month", ["m"] = "month", ["month"] = "month", ["dy"] = "dayofyear", ["y"] = "dayofyear", ["dayofyear"] = "dayofyear",
            ["dd"] = "day", ["d"] = "day", ["day"] = "day", ["wk"] = "week", ["ww"] = "week", ["week"] = "week",
            ["dw"] = "weekday", ["w"] = "weekday", ["weekday"] = "weekday", ["hh"] = "hour", ["hour"] = "hour",
            ["mi"] = "minute", ["n"] = "minute", ["minute"] = "minute", ["ss"] = "second", ["s"] = "second", ["second"] = "second",
            ["ms"] = "millisecond", ["millisecond"] = "millisecond",
        };

        static readonly Dictionary<int, string> DateStyles = new()
        {
            [1] = "MM/DD/YY", [101] = "MM/DD/YYYY", [2] = "YY.MM.DD", [102] = "YYYY.MM.DD", [3] = "DD/MM/YY", [103] = "DD/MM/YYYY",
            [4] = "DD.MM.YY", [104] = "DD.MM.YYYY", [5] = "DD-MM-YY", [105] = "DD-MM-YYYY", [6] = "DD Mon YY", [106] = "DD Mon YYYY",
            [7] = "Mon DD, YY", [107] = "Mon DD, YYYY", [8] = "HH24:MI:SS", [108] = "HH24:MI:SS", [10] = "MM-DD-YY", [110] = "MM-DD-YYYY",
            [11] = "YY/MM/DD", [111] = "YYYY/MM/DD", [12] = "YYMMDD", [112] = "YYYYMMDD", [14] = "HH24:MI:SS:MS", [114] = "HH24:MI:SS:MS",
            [20] = "YYYY-MM-DD HH24:MI:SS", [120] = "YYYY-MM-DD HH24:MI:SS", [21] = "YYYY-MM-DD HH24:MI:SS.MS", [121] = "YYYY-MM-DD HH24:MI:SS.MS",
            [23] = "YYYY-MM-DD", [126] = "YYYY-MM-DD\"T\"HH24:MI:SS.MS", [127] = "YYYY-MM-DD\"T\"HH24:MI:SS.MS",
            [0] = "Mon DD YYYY HH12:MIAM", [100] = "Mon DD YYYY HH12:MIAM", [9] = "Mon DD YYYY HH12:MI:SS:MSAM", [109] = "Mon DD YYYY HH12:MI:SS:MSAM",
        };

        static string XmlValueType(string t)
        {
            t = (t ?? "").ToLowerInvariant();
            return t.Contains("char") ? "text" : t.StartsWith("int") || t.StartsWith("bigint") || t.StartsWith("smallint") ? "bigint"
                 : t.StartsWith("decimal") || t.StartsWith("numeric") || t.StartsWith("money") ? "numeric" : t.Contains("date") ? "timestamp"
                 : t == "bit" ? "boolean" : t.StartsWith("float") ? "double precision" : "text";
        }

        public static string PgType(DataTypeReference dt)
        {
            if (dt is XmlDataTypeReference) return "xml";
            if (dt is not SqlDataTypeReference s) return dt.Name.BaseIdentifier.Value.ToLowerInvariant();
            var p = s.Parameters.Select(x => x.Value).ToList();
            string len = p.Count > 0 && !p[0].Equals("max", StringComparison.OrdinalIgnoreCase) ? "(" + string.Join(",", p) + ")" : "";
            return s.SqlDataTypeOption switch
            {
                SqlDataTypeOption.BigInt => "bigint",
                SqlDataTypeOption.Int => "integer",
                SqlDataTypeOption.SmallInt or SqlDataTypeOption.TinyInt => "smallint",
                SqlDataTypeOption.Bit => "boolean",
                SqlDataTypeOption.Decimal or SqlDataTypeOption.Numeric => "numeric" + len,
                SqlDataTypeOption.Money => "numeric(19,4)",
                SqlDataTypeOption.SmallMoney => "numeric(10,4)",
                SqlDataTypeOption.Float => p.Count > 0 && int.Parse(p[0]) <= 24 ? "real" : "double precision",
                SqlDataTypeOption.Real => "real",
                SqlDataTypeOption.DateTime or SqlDataTypeOption.SmallDateTime or SqlDataTypeOption.DateTime2 => "timestamp",
                SqlDataTypeOption.Date => "date",
                SqlDataTypeOption.Time => "time",
                SqlDataTypeOption.DateTimeOffset => "timestamptz",
                SqlDataTypeOption.Char or SqlDataTypeOption.NChar => "char" + len,
                SqlDataTypeOption.VarChar or SqlDataTypeOption.NVarChar => "varchar" + len,
                SqlDataTypeOption.Text or SqlDataTypeOption.NText or SqlDataTypeOption.Sql_Variant => "text",
                SqlDataTypeOption.Binary or SqlDataTypeOption.VarBinary or SqlDataTypeOption.Image => "bytea",
                SqlDataTypeOption.UniqueIdentifier => "uuid",
                _ => s.SqlDataTypeOption.ToString().ToLowerInvariant()
            };
        }

        /// <summary>Collects the edits of one statement while visiting it, then writes the new text.</summary>
        class Rewriter : TSqlFragmentVisitor
        {
            readonly IList<TSqlParserToken> tk;
            readonly Catalog cat;
            readonly IDictionary<string, string> vars;
            readonly Dictionary<int, string> names = new();
            readonly HashSet<int> funcs = new(), deleted = new();
            readonly Dictionary<int, string> replace = new();
            readonly Dictionary<int, (int last, Func<string> gen)> nodes = new();
            readonly Dictionary<int, List<Func<string>>> after = new();
            public readonly HashSet<int> Aliases = new();
            public readonly List<int> Used = new();
            readonly HashSet<string> tables = new(StringComparer.OrdinalIgnoreCase);

            public Rewriter(IList<TSqlParserToken> tokens, Catalog c, IDictionary<string, string> v) { tk = tokens; cat = c; vars = v; }

            void Delete(int a, int b) { for (int i = a; i <= b; i++) deleted.Add(i); }
            public void Replace(int a, int b, Func<string> gen) => nodes[a] = (b, gen);

            public override void Visit(LikePredicate node)
            {
                // SQL Server's default collation compares without case.
                for (int i = node.FirstExpression.LastTokenIndex + 1; i < node.SecondExpression.FirstTokenIndex; i++)
                    if (tk[i].TokenType == TSqlTokenType.Like) replace[i] = "ILIKE";
            }
            int Skip(int i, int step) { while (i >= 0 && i < tk.Count && tk[i].TokenType is TSqlTokenType.WhiteSpace or TSqlTokenType.SingleLineComment or TSqlTokenType.MultilineComment) i += step; return i; }

            public void DeleteClause(int first, int last)
            {
                int f = Skip(first - 1, -1);
                if (f >= 0 && tk[f].TokenType == TSqlTokenType.For) first = f;
                Delete(first, last);
            }

            public override void Visit(Identifier node) => names[node.FirstTokenIndex] = node.Value;

            public override void Visit(FunctionCall node)
            {
                int nameTok = node.FunctionName.FirstTokenIndex;
                funcs.Add(nameTok);
                var name = node.FunctionName.Value.ToUpperInvariant();
                TSqlFragment target = node.CallTarget switch
                {
                    ExpressionCallTarget e => e.Expression, MultiPartIdentifierCallTarget m => m.MultiPartIdentifier, _ => null
                };
                if (target is MultiPartIdentifier && name is not ("VALUE" or "EXIST" or "QUERY")) Delete(node.CallTarget.FirstTokenIndex, nameTok - 1);
                else if (target != null && node.Parameters.Count > 0)
                {
                    // xml methods: x.value('xpath', 'type'), x.exist('xpath'), x.query('xpath')
                    string X() => "xpath(" + Emit(node.Parameters[0].FirstTokenIndex, node.Parameters[0].LastTokenIndex)
                        + ", CAST(" + Emit(target.FirstTokenIndex, target.LastTokenIndex) + " AS xml))";
                    Func<string> gen = name switch
                    {
                        "VALUE" => () => $"CAST(CAST(({X()})[1] AS text) AS {XmlValueType((node.Parameters[1] as StringLiteral)?.Value)})",
                        "EXIST" => () => $"CASE WHEN array_length({X()}, 1) > 0 THEN 1 ELSE 0 END",
                        "QUERY" => () => $"CAST(array_to_string({X()}, '') AS xml)",
                        _ => null
                    };
                    if (gen != null) nodes[node.FirstTokenIndex] = (node.LastTokenIndex, gen);
                }
                if (name == "ISNULL") replace[nameTok] = "COALESCE";
                // ISNULL(x, '') of a number or a date gives x as text, '' where it is NULL (PostgreSQL
                // can't take '' as a number): the code writes it for columns it reads as text.
                if (name == "ISNULL" && node.Parameters.Count == 2 && node.Parameters[1] is StringLiteral { Value: "" })
                {
                    replace[Skip(nameTok + 1, 1)] = "(CAST(";
                    (after.TryGetValue(node.Parameters[0].LastTokenIndex, out var l) ? l : after[node.Parameters[0].LastTokenIndex] = new()).Add(() => " AS text)");
                }
                if (name is "DATEDIFF" or "DATEADD" or "DATEPART" or "DATENAME" && node.Parameters.Count > 0
                    && node.Parameters[0] is IdentifierLiteral or ColumnReferenceExpression)
                {
                    var part = node.Parameters[0];
                    var word = part is IdentifierLiteral il ? il.Value : ((ColumnReferenceExpression)part).MultiPartIdentifier.Identifiers.Last().Value;
                    replace[part.FirstTokenIndex] = "'" + (DateParts.TryGetValue(word, out var w) ? w : word.ToLowerInvariant()) + "'";
                    Delete(part.FirstTokenIndex + 1, part.LastTokenIndex);
                }
            }

            public override void Visit(ConvertCall node) =>
                nodes[node.FirstTokenIndex] = (node.LastTokenIndex, () => Convert(node));

            public override void Visit(SqlDataTypeReference node) => TypeNode(node);
            public override void Visit(XmlDataTypeReference node) => TypeNode(node);
            public override void Visit(UserDataTypeReference node) => TypeNode(node);
            void TypeNode(DataTypeReference node)
            {
                if (!nodes.ContainsKey(node.FirstTokenIndex)) nodes[node.FirstTokenIndex] = (node.LastTokenIndex, () => PgType(node));
            }

            public override void Visit(SchemaObjectName node)
            {
                if (node.BaseIdentifier != null && node.Identifiers.Count > 1)
                    Delete(node.FirstTokenIndex, node.BaseIdentifier.FirstTokenIndex - 1);
            }

            public override void Visit(NamedTableReference node)
            {
                if (node.SchemaObject.BaseIdentifier != null) tables.Add(node.SchemaObject.BaseIdentifier.Value);
                if (node.TableHints.Count == 0) return;
                int open = Skip(node.TableHints[0].FirstTokenIndex - 1, -1);
                int with = Skip(open - 1, -1);
                int close = Skip(node.TableHints.Last().LastTokenIndex + 1, 1);
                Delete(tk[with].TokenType == TSqlTokenType.With ? with : open, close);
            }

            public override void Visit(AssignmentSetClause node)
            {
                // UPDATE ... SET D.Col = x: PostgreSQL takes the column unqualified.
                var ids = node.Column?.MultiPartIdentifier?.Identifiers;
                if (ids != null && ids.Count > 1) Delete(node.Column.FirstTokenIndex, ids.Last().FirstTokenIndex - 1);
            }

            public override void Visit(UpdateSpecification node) => TargetFromClause(node, "");
            public override void Visit(DeleteSpecification node)
            {
                if (node.FromClause == null && node.Target is NamedTableReference && tk[Skip(node.FirstTokenIndex + 1, 1)].TokenType != TSqlTokenType.From)
                    replace[node.FirstTokenIndex] = tk[node.FirstTokenIndex].Text + " FROM";
                TargetFromClause(node, "FROM ");
            }

            /// <summary>UPDATE D SET ... FROM Tabla D WHERE ...  ->  UPDATE Tabla D SET ... WHERE ...</summary>
            void TargetFromClause(UpdateDeleteSpecificationBase node, string prefix)
            {
                if (node.FromClause?.TableReferences.Count != 1 || node.FromClause.TableReferences[0] is not NamedTableReference t
                    || node.Target is not NamedTableReference target) return;
                var name = target.SchemaObject.BaseIdentifier.Value;
                if (!name.Equals(t.Alias?.Value ?? t.SchemaObject.BaseIdentifier.Value, StringComparison.OrdinalIgnoreCase)) return;
                Replace(target.FirstTokenIndex, target.LastTokenIndex, () => prefix + Emit(t.FirstTokenIndex, t.LastTokenIndex));
                Replace(node.FromClause.FirstTokenIndex, node.FromClause.LastTokenIndex, () => "");
            }

            public override void Visit(SelectScalarExpression node)
            {
                // SELECT Alias = expr, or expr 'Alias' (a string as the alias)  ->  expr AS "Alias"
                if (node.ColumnName != null && (node.ColumnName.LastTokenIndex < node.Expression.FirstTokenIndex || node.ColumnName.ValueExpression != null))
                    nodes[node.FirstTokenIndex] = (node.LastTokenIndex,
                        () => Emit(node.Expression.FirstTokenIndex, node.Expression.LastTokenIndex) + " AS \"" + node.ColumnName.Value + "\"");
            }

            public override void Visit(QuerySpecification node)
            {
                var top = node.TopRowFilter;
                if (top == null || top.Percent) return;
                nodes[top.FirstTokenIndex] = (top.LastTokenIndex, () => "");
                int end = new TSqlFragment[] { node.OrderByClause, node.HavingClause, node.GroupByClause, node.WhereClause, node.FromClause, node.SelectElements.Last() }
                    .First(f => f != null).LastTokenIndex;
                if (!after.TryGetValue(end, out var l)) after[end] = l = new();
                l.Add(() => " LIMIT " + Emit(top.Expression.FirstTokenIndex, top.Expression.LastTokenIndex));
            }

            string Convert(ConvertCall c)
            {
                var type = PgType(c.DataType);
                var expr = Emit(c.Parameter.FirstTokenIndex, c.Parameter.LastTokenIndex);
                if (c.Style is IntegerLiteral lit && DateStyles.TryGetValue(int.Parse(lit.Value), out var fmt))
                {
                    if (type.StartsWith("varchar") || type.StartsWith("char") || type == "text")
                        return $"CAST(to_char(CAST({expr} AS timestamp), '{fmt}') AS {type})";
                    if (type is "timestamp" or "date")
                        return $"CAST(to_timestamp({expr}, '{fmt}') AS {type})";
                }
                return $"CAST({expr} AS {type})";
            }

            string Token(int i)
            {
                var t = tk[i];
                if (replace.TryGetValue(i, out var r)) return r;
                switch (t.TokenType)
                {
                    case TSqlTokenType.Identifier:
                    case TSqlTokenType.QuotedIdentifier:
                        if (!names.TryGetValue(i, out var n)) return t.Text;
                        if (Aliases.Contains(i)) return "\"" + n + "\"";
                        if (funcs.Contains(i)) return cat.Function(n) is string f ? "\"" + f + "\"" : n;
                        return "\"" + (cat.Declared(n, tables) ?? n.ToLowerInvariant()) + "\"";
                    case TSqlTokenType.Variable:
                        if (vars != null && vars.TryGetValue(t.Text.ToLowerInvariant(), out var p))
                        {
                            // Numbered per statement: PostgreSQL wants exactly the parameters a statement uses.
                            int g = int.Parse(p.Substring(1)), j = Used.IndexOf(g);
                            if (j < 0) { Used.Add(g); j = Used.Count - 1; }
                            return "$" + (j + 1);
                        }
                        if (t.Text.StartsWith("@@")) return t.Text.ToUpperInvariant() switch { "@@IDENTITY" => "lastval()", "@@ROWCOUNT" => "0", "@@TRANCOUNT" => "0", _ => "NULL" };
                        throw new SqlError(137, $"Must declare the scalar variable \"{t.Text}\".");
                    case TSqlTokenType.UnicodeStringLiteral:
                        return t.Text.Substring(1);
                    default:
                        return t.Text;
                }
            }

            public string Emit(int a, int b)
            {
                var sb = new StringBuilder();
                for (int i = a; i <= b; i++)
                {
                    if (nodes.TryGetValue(i, out var node) && node.last <= b && !deleted.Contains(i))
                    {
                        sb.Append(node.gen());
                        i = node.last;
                    }
                    else if (!deleted.Contains(i)) sb.Append(Token(i));
                    if (after.TryGetValue(i, out var l)) foreach (var g in l) sb.Append(g());
                }
                return sb.ToString();
            }
        }
    }
}
