// Stand-in for the EntityFramework6.Npgsql package (not served here): the EF6 provider services
// that EF finds by the invariant name "Npgsql" ("Npgsql.NpgsqlServices, EntityFramework6.Npgsql").
using System;
using System.Data.Common;
using System.Data.Entity.Core.Common;
using System.Data.Entity.Core.Common.CommandTrees;
using System.Data.Entity.Core.Metadata.Edm;
using System.Data.Entity.Infrastructure;
using System.Data.Entity.Infrastructure.DependencyResolution;
using System.Data.Entity.Migrations.Sql;

namespace Npgsql
{
    public sealed class NpgsqlServices : DbProviderServices
    {
        public static NpgsqlServices Instance { get; } = new NpgsqlServices();

        private NpgsqlServices()
        {
            AddDependencyResolver(new SingletonDependencyResolver<Func<MigrationSqlGenerator>>(() => new NpgsqlMigrationSqlGenerator(), "Npgsql"));
            AddDependencyResolver(new SingletonDependencyResolver<IDbConnectionFactory>(new NpgsqlConnectionFactory()));
        }

        /// <summary>
        /// The stub returns a fixed manifest token and never opens the connection, whereas the
        /// package reads the server version from the connection and returns that as the token.
        /// </summary>
        protected override string GetDbProviderManifestToken(DbConnection connection) => NpgsqlProviderManifest.Token;

        /// <summary>
        /// The manifest token is ignored here, and one shared manifest is always returned; the
        /// package builds its provider manifest from the token's server version.
        /// </summary>
        protected override DbProviderManifest GetDbProviderManifest(string manifestToken) => NpgsqlProviderManifest.Instance;

        protected override DbCommandDefinition CreateDbCommandDefinition(DbProviderManifest providerManifest, DbCommandTree commandTree)
        {
            var cmd = new NpgsqlCommand();
            var gen = new SqlGenerator(commandTree is DbModificationCommandTree ? cmd.Parameters : null);
            cmd.CommandText = gen.Generate(commandTree);
            if (commandTree is DbQueryCommandTree)
                foreach (var p in commandTree.Parameters)
                    cmd.Parameters.Add(new NpgsqlParameter(p.Key, SqlGenerator.DbType(p.Value)));
            return CreateCommandDefinition(cmd);
        }

        protected override bool DbDatabaseExists(DbConnection connection, int? commandTimeout, StoreItemCollection storeItemCollection)
        {
            if (connection.State == System.Data.ConnectionState.Open) return true;
            using (var c = ((NpgsqlConnection)connection).CloneWith(connection.ConnectionString))
            {
                try { c.Open(); return true; }
                catch (PostgresException e) when (e.SqlState == "3D000") { return false; }
            }
        }

        protected override void DbCreateDatabase(DbConnection connection, int? commandTimeout, StoreItemCollection storeItemCollection)
            => OnMaintenanceDb(connection, db => "CREATE DATABASE " + SqlGenerator.Q(db));

        protected override void DbDeleteDatabase(DbConnection connection, int? commandTimeout, StoreItemCollection storeItemCollection)
        {
            NpgsqlConnection.ClearPool((NpgsqlConnection)connection);
            OnMaintenanceDb(connection, db => "DROP DATABASE IF EXISTS " + SqlGenerator.Q(db));
        }

        // CREATE/DROP DATABASE cannot run inside the database itself, so they go through "postgres".
        private static void OnMaintenanceDb(DbConnection connection, Func<string, string> sql)
        {
            var b = new NpgsqlConnectionStringBuilder(connection.ConnectionString);
            var db = b.Database;
            b.Database = "postgres";
            using (var c = ((NpgsqlConnection)connection).CloneWith(b.ConnectionString))
            {
                c.Open();
                using (var cmd = new NpgsqlCommand(sql(db), c)) cmd.ExecuteNonQuery();
            }
        }
    }

    /// <summary>Builds NpgsqlConnections from raw "Server=..;Port=..;Database=..;User Id=..;Password=.." strings.</summary>
    public sealed class NpgsqlConnectionFactory : IDbConnectionFactory
    {
        public string BaseConnectionString { get; set; } = "Server=127.0.0.1;Port=5432";

        public DbConnection CreateConnection(string nameOrConnectionString)
            => new NpgsqlConnection(nameOrConnectionString.Contains("=") ? nameOrConnectionString
                : BaseConnectionString + ";Database=" + nameOrConnectionString);
    }
}
