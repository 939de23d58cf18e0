// Stand-in for the EntityFramework6.Npgsql package (not served here): PostgreSQL DDL for the
// operations of EF6 (automatic) migrations, including the __MigrationHistory rows.
using System;
using System.Collections.Generic;
using System.Data.Entity.Core.Metadata.Edm;
using System.Data.Entity.Migrations.Model;
using System.Data.Entity.Migrations.Sql;
using System.Linq;
using System.Text;

namespace Npgsql
{
    public class NpgsqlMigrationSqlGenerator : MigrationSqlGenerator
    {
        private List<MigrationStatement> statements;
        private HashSet<string> schemas;

        /// <summary>
        /// The providerManifestToken argument is ignored here, while the package's generator reads
        /// it as the server version and picks some statements by it; this stub always emits the
        /// same forms, such as CREATE SCHEMA IF NOT EXISTS.
        /// </summary>
        public override IEnumerable<MigrationStatement> Generate(IEnumerable<MigrationOperation> migrationOperations, string providerManifestToken)
        {
            statements = new List<MigrationStatement>();
            schemas = new HashSet<string>();
            foreach (var op in migrationOperations) Generate(op);
            return statements;
        }

        private void Add(string sql, bool suppressTransaction = false)
            => statements.Add(new MigrationStatement { Sql = sql, SuppressTransaction = suppressTransaction });

        private void Generate(MigrationOperation op)
        {
            switch (op)
            {
                case CreateTableOperation t:
                    EnsureSchema(t.Name);
                    var defs = t.Columns.Select(c => Column(c, false)).ToList();
                    if (t.PrimaryKey != null)
                        defs.Add("CONSTRAINT " + Ident(t.PrimaryKey.Name) + " PRIMARY KEY (" + Cols(t.PrimaryKey.Columns) + ")");
                    Add("CREATE TABLE " + Table(t.Name) + " (" + string.Join(", ", defs) + ")");
                    break;
                case DropTableOperation t: Add("DROP TABLE " + Table(t.Name)); break;
                case AddColumnOperation a:
                {
                    var c = a.Column;
                    var def = Column(c, false);
                    if (c.IsNullable == false && c.DefaultValue == null && c.DefaultValueSql == null && !c.IsIdentity && c.ClrDefaultValue != null)
                        def += " DEFAULT " + SqlGenerator.Literal(c.ClrDefaultValue); // existing rows need a value
                    Add("ALTER TABLE " + Table(a.Table) + " ADD " + def);
                    break;
                }
                case DropColumnOperation d: Add("ALTER TABLE " + Table(d.Table) + " DROP COLUMN " + SqlGenerator.Q(d.Name)); break;
                case AlterColumnOperation a:
                {
                    var c = a.Column;
                    var alter = "ALTER TABLE " + Table(a.Table) + " ALTER COLUMN " + SqlGenerator.Q(c.Name);
                    var type = ColumnType(c, true);
                    Add(alter + " TYPE " + type + " USING " + SqlGenerator.Q(c.Name) + "::" + type);
                    Add(alter + (c.IsNullable == false ? " SET NOT NULL" : " DROP NOT NULL"));
                    if (c.DefaultValue != null || c.DefaultValueSql != null) Add(alter + " SET" + Default(c));
                    break;
                }
                case AddPrimaryKeyOperation p:
                    Add("ALTER TABLE " + Table(p.Table) + " ADD CONSTRAINT " + Ident(p.Name) + " PRIMARY KEY (" + Cols(p.Columns) + ")");
                    break;
                case DropPrimaryKeyOperation p: Add("ALTER TABLE " + Table(p.Table) + " DROP CONSTRAINT " + Ident(p.Name)); break;
                case AddForeignKeyOperation f:
                    Add("ALTER TABLE " + Table(f.DependentTable) + " ADD CONSTRAINT " + Ident(f.Name) + " FOREIGN KEY (" + Cols(f.DependentColumns)
                        + ") REFERENCES " + Table(f.PrincipalTable) + " (" + Cols(f.PrincipalColumns) + ")" + (f.CascadeDelete ? " ON DELETE CASCADE" : ""));
                    break;
                case DropForeignKeyOperation f: Add("ALTER TABLE " + Table(f.DependentTable) + " DROP CONSTRAINT " + Ident(f.Name)); break;
                case CreateIndexOperation i:
                    Add("CREATE " + (i.IsUnique ? "UNIQUE " : "") + "INDEX " + IndexName(i.Table, i.Name) + " ON " + Table(i.Table) + " (" + Cols(i.Columns) + ")");
                    break;
                case DropIndexOperation i: Add("DROP INDEX " + SqlGenerator.Q(Split(i.Table).Item1) + "." + IndexName(i.Table, i.Name)); break;
                case RenameColumnOperation r:
                    Add("ALTER TABLE " + Table(r.Table) + " RENAME COLUMN " + SqlGenerator.Q(r.Name) + " TO " + SqlGenerator.Q(r.NewName));
                    break;
                case RenameTableOperation r: Add("ALTER TABLE " + Table(r.Name) + " RENAME TO " + SqlGenerator.Q(Split(r.NewName).Item2)); break;
                case RenameIndexOperation r:
                    Add("ALTER INDEX " + SqlGenerator.Q(Split(r.Table).Item1) + "." + IndexName(r.Table, r.Name) + " RENAME TO " + IndexName(r.Table, r.NewName));
                    break;
                case MoveTableOperation m:
                    EnsureSchema(m.NewSchema + ".x");
                    Add("ALTER TABLE " + Table(m.Name) + " SET SCHEMA " + SqlGenerator.Q(m.NewSchema));
                    break;
                case SqlOperation s: Add(s.Sql, s.SuppressTransaction); break;
                case HistoryOperation h:
                    foreach (var tree in h.CommandTrees) Add(new SqlGenerator(null).Generate(tree));
                    break;
                case UpdateDatabaseOperation _: break; // only used for scripts
                default: throw new NotSupportedException("Migration operation " + op.GetType().Name);
            }
        }

        private void EnsureSchema(string table)
        {
            var schema = Split(table).Item1;
            if (schemas.Add(schema)) Add("CREATE SCHEMA IF NOT EXISTS " + SqlGenerator.Q(schema));
        }

        private static Tuple<string, string> Split(string name)
        {
            var i = name.IndexOf('.');
            return i < 0 ? Tuple.Create("dbo", name) : Tuple.Create(name.Substring(0, i), name.Substring(i + 1));
        }

        private static string Table(string name) { var t = Split(name); return SqlGenerator.Q(t.Item1) + "." + SqlGenerator.Q(t.Item2); }

        private static string Cols(IEnumerable<string> cols) => string.Join(", ", cols.Select(SqlGenerator.Q));

        // Index names are unique per schema in PostgreSQL (EF's are per table), so the table name goes in front.
        private static string IndexName(string table, string name) => Ident(Split(table).Item2 + "_" + name);

        // PostgreSQL cuts names at 63 bytes; cut long ones ourselves with a hash so they stay distinct.
        private static string Ident(string name)
        {
            if (Encoding.UTF8.GetByteCount(name) <= 63) return SqlGenerator.Q(name);
            uint h = 2166136261;
            foreach (var ch in name) h = (h ^ ch) * 16777619;
            var cut = name.Substring(0, 50);
            while (Encoding.UTF8.GetByteCount(cut) > 54) cut = cut.Substring(0, cut.Length - 1);
            return SqlGenerator.Q(cut + "_" + h.ToString("x8"));
        }

        private static string Column(ColumnModel c, bool alter)
            => SqlGenerator.Q(c.Name) + " " + ColumnType(c, alter) + (c.IsNullable == false ? " NOT NULL" : "") + Default(c);

        private static string Default(ColumnModel c)
            => c.DefaultValueSql != null ? " DEFAULT " + c.DefaultValueSql : c.DefaultValue != null ? " DEFAULT " + SqlGenerator.Literal(c.DefaultValue) : "";

        private static string ColumnType(ColumnModel c, bool alter)
        {
            if (c.IsIdentity && !alter && (c.StoreType == null || c.StoreType.StartsWith("int")))
                switch (c.Type)
                {
                    case PrimitiveTypeKind.Int16: return "smallserial";
                    case PrimitiveTypeKind.Int32: return "serial";
                    case PrimitiveTypeKind.Int64: return "bigserial";
                }
            var type = c.StoreType ?? (c.Type == PrimitiveTypeKind.String && c.MaxLength != null ? "varchar" : SqlGenerator.TypeName(c.Type));
            if (type == "varchar" && c.MaxLength != null) return "varchar(" + c.MaxLength + ")";
            if (type == "numeric") return "numeric(" + (c.Precision ?? 18) + "," + (c.Scale ?? 2) + ")";
            return type;
        }
    }
}
