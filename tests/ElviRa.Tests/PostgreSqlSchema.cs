using System;
using System.IO;
using ElviRa.Data;
using ElviRa.Relational;
using ElviRa.Utility;
using Npgsql;
using Xunit;

[CollectionDefinition("PostgreSQL")]
public class PostgreSqlCollection : ICollectionFixture<PostgreSqlSchema> {}

/// <summary>
/// Loads 004's schema (004_ElviRa/src/Schema) into an emptied test database once for the tests of
/// the relational store. The connection comes from ELVIRA_PG; the database is created if missing.
/// </summary>
public class PostgreSqlSchema : ILocatorFor<IDataStore>
{
    public static readonly string ConnectionString =
        Environment.GetEnvironmentVariable("ELVIRA_PG") ?? "Host=localhost;Username=ci;Password=ci;Database=elvira_rel_test";

    public PostgreSqlSchema()
    {
        Load(ConnectionString);
        AddMember(101, "alice", "secret", "alice@example.com");
        AddMember(102, "bob", "hunter2", "bob@example.com", disabled: true);
        AddMember(20, "admin", "root", "admin@example.com");
    }

    /// <summary>
    /// Creates the database the connection names when it is missing and loads the schema into it
    /// afresh.
    /// </summary>
    public static void Load(string connectionString)
    {
        var server = new NpgsqlConnectionStringBuilder(connectionString);
        var database = server.Database;
        server.Database = "postgres";
        using (var connection = new NpgsqlConnection(server.ToString()))
        {
            connection.Open();
            var exists = new NpgsqlCommand("SELECT count(*) FROM pg_database WHERE datname = @name", connection);
            exists.Parameters.AddWithValue("name", database);
            if ((long)exists.ExecuteScalar() == 0)
                new NpgsqlCommand("CREATE DATABASE " + PostgreSqlRenderer.Quote(database), connection).ExecuteNonQuery();
        }
        var schema = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema");
        using (var connection = new NpgsqlConnection(connectionString))
        {
            connection.Open();
            new NpgsqlCommand("DROP SCHEMA IF EXISTS public CASCADE; DROP SCHEMA IF EXISTS dbo CASCADE; CREATE SCHEMA public;", connection).ExecuteNonQuery();
            foreach (var file in new[] { "Tables.sql", "Procedures.sql" })
                new NpgsqlCommand(File.ReadAllText(Path.Combine(schema, file)), connection).ExecuteNonQuery();
        }
    }

    public IDataStore Store { get { return new PostgreSqlDataStore(ConnectionString); } }

    public IDataStore Resolve() { return Store; }

    /// <summary>
    /// Adds a row through the store's own insert statement; the new serial ID when there is one.
    /// </summary>
    public object Insert(string table, params object[] columnsAndValues)
    {
        var batch = new Batch();
        var id = table == "String" || table == "Audit" ? batch.OutputParameter("id", System.Data.DbType.Int32) : null;
        var insert = id != null ? new InsertStatement(table, id) : new InsertStatement(table);
        for (var i = 0; i < columnsAndValues.Length; i += 2)
            insert.Insert((string)columnsAndValues[i], Expression.Infer(columnsAndValues[i + 1] ?? DBNull.Value));
        batch.Statements.Add(insert);
        Store.Execute(batch);
        return id != null ? id.Value : null;
    }

    /// <summary>
    /// A member with a login; its e-mail is kept in the string store.
    /// </summary>
    public void AddMember(int id, string username, string password, string email, bool usesLicense = true, bool disabled = false, int? defaultRole = null)
    {
        var emailId = Insert("String", "Value", email);
        Insert("Member", "ID", id, "AuditBegin", 1, "Name", username, "Email", emailId, "UsesLicense", usesLicense ? 1 : 0, "DefaultRoleID", (object)defaultRole);
        Insert("Login", "ID", id, "Username", username, "PasswordHash", new ElviRa.Security.PasswordHash(password).Hash, "IsLoginDisabled", disabled ? 1 : 0);
    }
}
