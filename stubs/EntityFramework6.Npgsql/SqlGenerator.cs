// Stand-in for the EntityFramework6.Npgsql package (not served here): turns EF6 command trees
// (query, insert, update, delete) into PostgreSQL text with quoted identifiers.
using System;
using System.Collections.Generic;
using System.Data.Entity.Core.Common.CommandTrees;
using System.Data.Entity.Core.Metadata.Edm;
using System.Globalization;
using System.Linq;
using System.Text;
using NpgsqlTypes;

namespace Npgsql
{
    // What a variable (binding name) stands for: the columns of a FROM item, or a row of such items (a join).
    internal class Ref { }

    internal sealed class ColRef : Ref
    {
        public string Alias;
        public Dictionary<string, string> Map; // property name -> column name, when renamed in a subquery
        public ColRef(string alias, Dictionary<string, string> map = null) { Alias = alias; Map = map; }
        public string Col(string prop)
            => (Alias == null ? "" : SqlGenerator.Q(Alias) + ".") + SqlGenerator.Q(Map != null && Map.TryGetValue(prop, out var c) ? c : prop);
    }

    internal sealed class RowRef : Ref
    {
        public readonly Dictionary<string, Ref> Items = new Dictionary<string, Ref>();
    }

    // One SELECT statement under construction; operators merge into it while SQL allows, else it gets wrapped.
    internal sealed class Sel
    {
        public string From, Where, Limit, Offset;
        public Ref FromRef;
        public List<string> Cols, GroupBy, OrderBy;
        public Ref Shape; // the output columns (alias not yet known) when Cols is set
        public bool Distinct;

        public bool Plain => Cols == null && Where == null && GroupBy == null && OrderBy == null && Limit == null && Offset == null && !Distinct;

        public override string ToString()
        {
            var sb = new StringBuilder("SELECT ");
            if (Distinct) sb.Append("DISTINCT ");
            sb.Append(Cols == null ? "*" : string.Join(", ", Cols));
            if (From != null) sb.Append(" FROM ").Append(From);
            if (Where != null) sb.Append(" WHERE ").Append(Where);
            if (GroupBy != null && GroupBy.Count > 0) sb.Append(" GROUP BY ").Append(string.Join(", ", GroupBy));
            if (OrderBy != null) sb.Append(" ORDER BY ").Append(string.Join(", ", OrderBy));
            if (Limit != null) sb.Append(" LIMIT ").Append(Limit);
            if (Offset != null) sb.Append(" OFFSET ").Append(Offset);
            return sb.ToString();
        }
    }

    internal sealed class SqlGenerator
    {
        private readonly Dictionary<string, Ref> vars = new Dictionary<string, Ref>();
        private readonly NpgsqlParameterCollection parameters; // DML constants become parameters; null: literals (migration scripts)
        private int aliasCount;

        public SqlGenerator(NpgsqlParameterCollection parameters) { this.parameters = parameters; }

        public static string Q(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

        public static string Table(EntitySetBase set)
            => Q(set.Schema ?? "dbo") + "." + Q(set.Table ?? set.Name);

        public string Generate(DbCommandTree tree)
        {
            switch (tree)
            {
                case DbQueryCommandTree q:
                    var s = Rel(q.Query);
                    if (s.Cols == null) Expand(s, q.Query);
                    return s.ToString();
                case DbInsertCommandTree i:
                {
                    var table = Target(i.Target);
                    var sets = i.SetClauses.Cast<DbSetClause>().ToList();
                    var sql = "INSERT INTO " + table + (sets.Count == 0 ? " DEFAULT VALUES"
                        : " (" + string.Join(", ", sets.Select(c => Sql(c.Property))) + ") VALUES (" + string.Join(", ", sets.Select(c => Sql(c.Value))) + ")");
                    return sql + Returning(i.Returning);
                }
                case DbUpdateCommandTree u:
                {
                    var table = Target(u.Target);
                    var sets = u.SetClauses.Cast<DbSetClause>().Select(c => Sql(c.Property) + " = " + Sql(c.Value)).ToList();
                    if (sets.Count == 0) // nothing to change: touch the row so the affected-row count still says it exists
                    {
                        var col = Q(Props(ElemType(u.Target.Expression)).First().Name);
                        sets.Add(col + " = " + col);
                    }
                    return "UPDATE " + table + " SET " + string.Join(", ", sets) + " WHERE " + Sql(u.Predicate) + Returning(u.Returning);
                }
                case DbDeleteCommandTree d:
                    return "DELETE FROM " + Target(d.Target) + " WHERE " + Sql(d.Predicate);
                default:
                    throw new NotSupportedException("Command tree " + tree.GetType().Name);
            }
        }

        private string Target(DbExpressionBinding target)
        {
            vars[target.VariableName] = new ColRef(null);
            return Table(((DbScanExpression)target.Expression).Target);
        }

        private string Returning(DbExpression returning)
        {
            if (returning == null) return "";
            var n = (DbNewInstanceExpression)returning;
            var props = Props(n.ResultType.EdmType).ToList();
            return " RETURNING " + string.Join(", ", n.Arguments.Select((a, i) => Sql(a) + " AS " + Q(props[i].Name)));
        }

        // ---- relational expressions ----

        private Sel Rel(DbExpression e)
        {
            switch (e)
            {
                case DbScanExpression scan:
                {
                    var alias = "Extent_" + ++aliasCount;
                    return new Sel { From = Table(scan.Target) + " AS " + Q(alias), FromRef = new ColRef(alias) };
                }
                case DbFilterExpression f:
                {
                    var s = Bind(f.Input.Expression, i => i.Cols == null && i.GroupBy == null && i.Limit == null && i.Offset == null && !i.Distinct, f.Input.VariableName);
                    var p = Sql(f.Predicate);
                    s.Where = s.Where == null ? p : "(" + s.Where + ") AND (" + p + ")";
                    return s;
                }
                case DbProjectExpression p:
                {
                    var s = Bind(p.Input.Expression, i => i.Cols == null && !i.Distinct, p.Input.VariableName);
                    if (p.Projection is DbNewInstanceExpression n && n.ResultType.EdmType is RowType row)
                        s.Cols = n.Arguments.Select((a, i) => Sql(a) + " AS " + Q(row.Properties[i].Name)).ToList();
                    else
                        s.Cols = new List<string> { Sql(p.Projection) + " AS \"C1\"" };
                    s.Shape = new ColRef(null);
                    return s;
                }
                case DbSortExpression so:
                {
                    var s = Bind(so.Input.Expression, i => i.Cols == null && i.GroupBy == null && i.Limit == null && i.Offset == null && !i.Distinct, so.Input.VariableName);
                    s.OrderBy = so.SortOrder.Select(Key).ToList();
                    return s;
                }
                case DbSkipExpression sk:
                {
                    var s = Bind(sk.Input.Expression, i => i.Cols == null && i.GroupBy == null && i.Limit == null && i.Offset == null && !i.Distinct, sk.Input.VariableName);
                    s.OrderBy = sk.SortOrder.Select(Key).ToList();
                    s.Offset = Sql(sk.Count);
                    return s;
                }
                case DbLimitExpression l:
                {
                    var s = Rel(l.Argument);
                    if (s.Limit != null) s = Wrap(s, l.Argument, "Limit_" + ++aliasCount);
                    s.Limit = Sql(l.Limit);
                    return s;
                }
                case DbDistinctExpression d:
                {
                    var s = Rel(d.Argument);
                    if (s.Distinct || s.Limit != null || s.Offset != null || s.OrderBy != null) s = Wrap(s, d.Argument, "Distinct_" + ++aliasCount);
                    if (s.Cols == null) Expand(s, d.Argument);
                    s.Distinct = true;
                    return s;
                }
                case DbGroupByExpression g:
                {
                    var s = Bind(g.Input.Expression, i => i.Cols == null && i.GroupBy == null && i.Limit == null && i.Offset == null && !i.Distinct,
                        g.Input.VariableName, g.Input.GroupVariableName);
                    var props = Props(ElemType(g)).ToList();
                    s.GroupBy = g.Keys.Select(Sql).ToList();
                    s.Cols = s.GroupBy.Select((k, i) => k + " AS " + Q(props[i].Name))
                        .Concat(g.Aggregates.Select((a, i) => Aggregate((DbFunctionAggregate)a) + " AS " + Q(props[g.Keys.Count + i].Name))).ToList();
                    s.Shape = new ColRef(null);
                    return s;
                }
                case DbJoinExpression j:
                {
                    var kind = j.ExpressionKind == DbExpressionKind.InnerJoin ? " INNER JOIN " : j.ExpressionKind == DbExpressionKind.LeftOuterJoin ? " LEFT OUTER JOIN " : " FULL OUTER JOIN ";
                    var l = JoinSide(j.Left);
                    var r = JoinSide(j.Right);
                    var row = new RowRef();
                    row.Items[j.Left.VariableName] = l.FromRef;
                    row.Items[j.Right.VariableName] = r.FromRef;
                    return new Sel { From = l.From + kind + r.From + " ON " + Sql(j.JoinCondition), FromRef = row };
                }
                case DbCrossJoinExpression cj:
                {
                    var row = new RowRef();
                    var froms = cj.Inputs.Select(b => { var side = JoinSide(b); row.Items[b.VariableName] = side.FromRef; return side.From; }).ToList();
                    return new Sel { From = string.Join(" CROSS JOIN ", froms), FromRef = row };
                }
                case DbApplyExpression a:
                {
                    var l = JoinSide(a.Input);
                    var r = Bind(a.Apply.Expression, i => false, a.Apply.VariableName);
                    var lateral = r.From.StartsWith("(") ? "LATERAL " : "";
                    var row = new RowRef();
                    row.Items[a.Input.VariableName] = l.FromRef;
                    row.Items[a.Apply.VariableName] = r.FromRef;
                    return new Sel
                    {
                        From = l.From + (a.ExpressionKind == DbExpressionKind.CrossApply ? " CROSS JOIN " + lateral + r.From : " LEFT JOIN " + lateral + r.From + " ON TRUE"),
                        FromRef = row
                    };
                }
                case DbNewInstanceExpression n when n.ResultType.EdmType is CollectionType && n.Arguments.Count == 1:
                    return new Sel { Cols = new List<string> { Sql(n.Arguments[0]) + " AS \"X\"" }, Shape = new ColRef(null) };
                default:
                    throw new NotSupportedException("Query expression " + e.ExpressionKind);
            }
        }

        private string Key(DbSortClause k) => Sql(k.Expression) + (k.Ascending ? "" : " DESC");

        // The input of an operator under the given variable names: merged into the input's SELECT when allowed, else a subquery.
        private Sel Bind(DbExpression input, Func<Sel, bool> canMerge, params string[] names)
        {
            Sel s;
            if (input is DbScanExpression scan)
                s = new Sel { From = Table(scan.Target) + " AS " + Q(names[0]), FromRef = new ColRef(names[0]) };
            else
            {
                s = Rel(input);
                if (!canMerge(s)) s = Wrap(s, input, names[0]);
            }
            foreach (var n in names) vars[n] = s.FromRef;
            return s;
        }

        private Sel JoinSide(DbExpressionBinding b)
        {
            var s = Bind(b.Expression, i => i.Plain, b.VariableName);
            if (s.FromRef is RowRef) s.From = "(" + s.From + ")";
            return s;
        }

        private Sel Wrap(Sel s, DbExpression e, string alias)
        {
            if (s.Cols == null) Expand(s, e);
            return new Sel { From = "(" + s + ") AS " + Q(alias), FromRef = WithAlias(s.Shape, alias) };
        }

        private static Ref WithAlias(Ref r, string alias)
        {
            if (r is ColRef c) return new ColRef(alias, c.Map);
            var row = new RowRef();
            foreach (var kv in ((RowRef)r).Items) row.Items[kv.Key] = WithAlias(kv.Value, alias);
            return row;
        }

        // Lists every column of a SELECT * explicitly, renaming clashes (joins), and records where each went.
        private void Expand(Sel s, DbExpression e)
        {
            var cols = new List<string>();
            var used = new HashSet<string>();
            s.Shape = Expand(s.FromRef, ElemType(e), cols, used);
            s.Cols = cols;
        }

        private static Ref Expand(Ref r, EdmType type, List<string> cols, HashSet<string> used)
        {
            if (r is RowRef rr)
            {
                var row = new RowRef();
                foreach (var p in Props(type)) row.Items[p.Name] = Expand(rr.Items[p.Name], p.TypeUsage.EdmType, cols, used);
                return row;
            }
            var c = (ColRef)r;
            var map = new Dictionary<string, string>();
            foreach (var p in Props(type))
            {
                var name = p.Name;
                for (var i = 1; !used.Add(name); i++) name = p.Name + i;
                cols.Add(c.Col(p.Name) + " AS " + Q(name));
                map[p.Name] = name;
            }
            return new ColRef(null, map);
        }

        private static EdmType ElemType(DbExpression e) => ((CollectionType)e.ResultType.EdmType).TypeUsage.EdmType;

        private static IEnumerable<EdmProperty> Props(EdmType t)
            => t is RowType r ? r.Properties : t is EntityType en ? en.Properties : t is ComplexType c ? c.Properties : Enumerable.Empty<EdmProperty>();

        private string Aggregate(DbFunctionAggregate a)
        {
            var args = a.Arguments.Select(Sql).ToList();
            var name = a.Function.Name == "BigCount" ? "COUNT" : a.Function.Name.ToUpperInvariant();
            if (name == "STDEV") name = "STDDEV_SAMP";
            return "CAST(" + name + "(" + (a.Distinct ? "DISTINCT " : "") + string.Join(", ", args) + ") AS " + TypeName(a.ResultType) + ")";
        }

        // ---- scalar expressions ----

        private Ref Resolve(DbExpression e)
        {
            switch (e)
            {
                case DbVariableReferenceExpression v: return vars[v.VariableName];
                case DbPropertyExpression p: return ((RowRef)Resolve(p.Instance)).Items[p.Property.Name];
                default: throw new NotSupportedException("Row expression " + e.ExpressionKind);
            }
        }

        private string Sql(DbExpression e)
        {
            switch (e)
            {
                case DbConstantExpression c:
                    if (parameters == null) return Literal(c.Value);
                    var prm = new NpgsqlParameter("p" + parameters.Count, DbType(c.ResultType)) { Value = c.Value };
                    parameters.Add(prm);
                    return "@" + prm.ParameterName;
                case DbParameterReferenceExpression p: return "@" + p.ParameterName;
                case DbNullExpression n: return "CAST(NULL AS " + TypeName(n.ResultType) + ")";
                case DbPropertyExpression p: return ((ColRef)Resolve(p.Instance)).Col(p.Property.Name);
                case DbComparisonExpression c:
                    var op = c.ExpressionKind == DbExpressionKind.Equals ? " = " : c.ExpressionKind == DbExpressionKind.NotEquals ? " <> "
                        : c.ExpressionKind == DbExpressionKind.LessThan ? " < " : c.ExpressionKind == DbExpressionKind.LessThanOrEquals ? " <= "
                        : c.ExpressionKind == DbExpressionKind.GreaterThan ? " > " : " >= ";
                    return "(" + Sql(c.Left) + op + Sql(c.Right) + ")";
                case DbAndExpression a: return "(" + Sql(a.Left) + " AND " + Sql(a.Right) + ")";
                case DbOrExpression o: return "(" + Sql(o.Left) + " OR " + Sql(o.Right) + ")";
                case DbNotExpression n: return "(NOT " + Sql(n.Argument) + ")";
                case DbIsNullExpression n: return "(" + Sql(n.Argument) + " IS NULL)";
                case DbLikeExpression l:
                    return "(" + Sql(l.Argument) + " LIKE " + Sql(l.Pattern) + (l.Escape is DbNullExpression ? "" : " ESCAPE " + Sql(l.Escape)) + ")";
                case DbCaseExpression c:
                    return "CASE" + string.Concat(c.When.Select((w, i) => " WHEN " + Sql(w) + " THEN " + Sql(c.Then[i]))) + " ELSE " + Sql(c.Else) + " END";
                case DbCastExpression c: return "CAST(" + Sql(c.Argument) + " AS " + TypeName(c.ResultType) + ")";
                case DbArithmeticExpression a:
                    if (a.ExpressionKind == DbExpressionKind.UnaryMinus) return "(-" + Sql(a.Arguments[0]) + ")";
                    var aop = a.ExpressionKind == DbExpressionKind.Plus ? " + " : a.ExpressionKind == DbExpressionKind.Minus ? " - "
                        : a.ExpressionKind == DbExpressionKind.Multiply ? " * " : a.ExpressionKind == DbExpressionKind.Divide ? " / " : " % ";
                    return "(" + Sql(a.Arguments[0]) + aop + Sql(a.Arguments[1]) + ")";
                case DbFunctionExpression f: return Function(f);
                case DbInExpression i: return "(" + Sql(i.Item) + " IN (" + string.Join(", ", i.List.Select(Sql)) + "))";
                case DbIsEmptyExpression x: return "(NOT EXISTS (" + Rel(x.Argument) + "))";
                case DbElementExpression el:
                    var s = Rel(el.Argument);
                    if (s.Cols == null) Expand(s, el.Argument);
                    return "(" + s + ")";
                default: throw new NotSupportedException("Expression " + e.ExpressionKind);
            }
        }

        private string Function(DbFunctionExpression f)
        {
            var a = f.Arguments.Select(Sql).ToList();
            if (f.Function.NamespaceName != "Edm") return f.Function.Name + "(" + string.Join(", ", a) + ")";
            switch (f.Function.Name)
            {
                case "ToLower": return "lower(" + a[0] + ")";
                case "ToUpper": return "upper(" + a[0] + ")";
                case "Trim": return "btrim(" + a[0] + ")";
                case "LTrim": return "ltrim(" + a[0] + ")";
                case "RTrim": return "rtrim(" + a[0] + ")";
                case "Length": return "char_length(" + a[0] + ")";
                case "Concat": return "(" + a[0] + " || " + a[1] + ")";
                case "IndexOf": return "strpos(" + a[1] + ", " + a[0] + ")";
                case "Substring": return "substr(" + a[0] + ", " + a[1] + ", " + a[2] + ")";
                case "Left": return "left(" + a[0] + ", " + a[1] + ")";
                case "Right": return "right(" + a[0] + ", " + a[1] + ")";
                case "Replace": return "replace(" + a[0] + ", " + a[1] + ", " + a[2] + ")";
                case "Contains": return Like(a[0], "'%' || " + EscapeLike(a[1]) + " || '%'");
                case "StartsWith": return Like(a[0], EscapeLike(a[1]) + " || '%'");
                case "EndsWith": return Like(a[0], "'%' || " + EscapeLike(a[1]));
                case "Year": case "Month": case "Day": case "Hour": case "Minute":
                    return "CAST(EXTRACT(" + f.Function.Name.ToUpperInvariant() + " FROM " + a[0] + ") AS int4)";
                case "Second": return "CAST(floor(EXTRACT(SECOND FROM " + a[0] + ")) AS int4)";
                case "CurrentDateTime": return "LOCALTIMESTAMP";
                case "CurrentUtcDateTime": return "(now() AT TIME ZONE 'UTC')";
                case "Abs": case "Floor": case "Round": return f.Function.Name.ToLowerInvariant() + "(" + string.Join(", ", a) + ")";
                case "Ceiling": return "ceil(" + a[0] + ")";
                // Edm canonical functions not listed above throw NotSupportedException in this
                // stub, while the package translates a wider set of them.
                default: throw new NotSupportedException("Function Edm." + f.Function.Name);
            }
        }

        private static string Like(string arg, string pattern) => "(" + arg + " LIKE (" + pattern + ") ESCAPE '\\')";

        private static string EscapeLike(string s) => "replace(replace(replace(" + s + ", '\\', '\\\\'), '%', '\\%'), '_', '\\_')";

        // ---- types and literals ----

        public static string TypeName(TypeUsage t) => TypeName(((PrimitiveType)t.EdmType).PrimitiveTypeKind);

        public static string TypeName(PrimitiveTypeKind kind)
        {
            switch (kind)
            {
                case PrimitiveTypeKind.Boolean: return "bool";
                case PrimitiveTypeKind.Byte: case PrimitiveTypeKind.SByte: case PrimitiveTypeKind.Int16: return "int2";
                case PrimitiveTypeKind.Int32: return "int4";
                case PrimitiveTypeKind.Int64: return "int8";
                case PrimitiveTypeKind.Single: return "float4";
                case PrimitiveTypeKind.Double: return "float8";
                case PrimitiveTypeKind.Decimal: return "numeric";
                case PrimitiveTypeKind.String: return "text";
                case PrimitiveTypeKind.Binary: return "bytea";
                case PrimitiveTypeKind.DateTime: return "timestamp";
                case PrimitiveTypeKind.DateTimeOffset: return "timestamptz";
                case PrimitiveTypeKind.Time: return "interval";
                case PrimitiveTypeKind.Guid: return "uuid";
                default: throw new NotSupportedException("Type " + kind);
            }
        }

        public static NpgsqlDbType DbType(TypeUsage t)
        {
            switch (((PrimitiveType)t.EdmType).PrimitiveTypeKind)
            {
                case PrimitiveTypeKind.Boolean: return NpgsqlDbType.Boolean;
                case PrimitiveTypeKind.Byte: case PrimitiveTypeKind.SByte: case PrimitiveTypeKind.Int16: return NpgsqlDbType.Smallint;
                case PrimitiveTypeKind.Int32: return NpgsqlDbType.Integer;
                case PrimitiveTypeKind.Int64: return NpgsqlDbType.Bigint;
                case PrimitiveTypeKind.Single: return NpgsqlDbType.Real;
                case PrimitiveTypeKind.Double: return NpgsqlDbType.Double;
                case PrimitiveTypeKind.Decimal: return NpgsqlDbType.Numeric;
                case PrimitiveTypeKind.Binary: return NpgsqlDbType.Bytea;
                case PrimitiveTypeKind.DateTime: return NpgsqlDbType.Timestamp;
                case PrimitiveTypeKind.DateTimeOffset: return NpgsqlDbType.TimestampTz;
                case PrimitiveTypeKind.Time: return NpgsqlDbType.Interval;
                case PrimitiveTypeKind.Guid: return NpgsqlDbType.Uuid;
                default: return NpgsqlDbType.Text;
            }
        }

        public static string Literal(object v)
        {
            switch (v)
            {
                case null: return "NULL";
                case bool b: return b ? "TRUE" : "FALSE";
                case string s: return "'" + s.Replace("'", "''") + "'";
                case DateTime d: return "TIMESTAMP '" + d.ToString("yyyy-MM-dd HH:mm:ss.ffffff", CultureInfo.InvariantCulture) + "'";
                case DateTimeOffset d: return "TIMESTAMPTZ '" + d.ToString("yyyy-MM-dd HH:mm:ss.ffffffzzz", CultureInfo.InvariantCulture) + "'";
                case byte[] bytes: return "'\\x" + BitConverter.ToString(bytes).Replace("-", "") + "'::bytea";
                case Guid g: return "'" + g + "'::uuid";
                case TimeSpan t: return "INTERVAL '" + t.ToString("c", CultureInfo.InvariantCulture) + "'";
                case int i: return i.ToString(CultureInfo.InvariantCulture);
                case Enum en: return Convert.ToInt64(en).ToString(CultureInfo.InvariantCulture);
                case short _: case byte _: case sbyte _: return "CAST(" + Convert.ToString(v, CultureInfo.InvariantCulture) + " AS int2)";
                case long l: return "CAST(" + l.ToString(CultureInfo.InvariantCulture) + " AS int8)";
                case float f: return "CAST(" + f.ToString("R", CultureInfo.InvariantCulture) + " AS float4)";
                case double d: return "CAST(" + d.ToString("R", CultureInfo.InvariantCulture) + " AS float8)";
                case decimal m: return "CAST(" + m.ToString(CultureInfo.InvariantCulture) + " AS numeric)";
                default: throw new NotSupportedException("Constant of type " + v.GetType());
            }
        }
    }
}
