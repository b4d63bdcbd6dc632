using System;
using System.IO;
using ElviRa.Data;
using ElviRa.Relational;
using Npgsql;

/// <summary>
/// 004's schema loaded afresh into the asset tests' own database, named by ELVIRA_ASSET_PG
/// (default elvira_asset_test on this machine); created when missing.
/// </summary>
public class AssetDatabase
{
    public static readonly string ConnectionString =
        Environment.GetEnvironmentVariable("ELVIRA_ASSET_PG") ?? "Host=localhost;Username=ci;Password=ci;Database=elvira_asset_test";

    public AssetDatabase()
    {
        var server = new NpgsqlConnectionStringBuilder(ConnectionString) { Database = "postgres" };
        var database = new NpgsqlConnectionStringBuilder(ConnectionString).Database;
        using (var connection = new NpgsqlConnection(server.ToString()))
        {
            connection.Open();
            var exists = new NpgsqlCommand("SELECT count(*) FROM pg_database WHERE datname = @name", connection);
            exists.Parameters.AddWithValue("name", database);
            if ((long)exists.ExecuteScalar() == 0)
                new NpgsqlCommand("CREATE DATABASE " + PostgreSqlRenderer.Quote(database), connection).ExecuteNonQuery();
        }
        var schema = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema");
        using (var connection = new NpgsqlConnection(ConnectionString))
        {
            connection.Open();
            new NpgsqlCommand("DROP SCHEMA IF EXISTS public CASCADE; DROP SCHEMA IF EXISTS dbo CASCADE; CREATE SCHEMA public;", connection).ExecuteNonQuery();
            foreach (var file in new[] { "Tables.sql", "Procedures.sql" })
                new NpgsqlCommand(File.ReadAllText(Path.Combine(schema, file)), connection).ExecuteNonQuery();
        }
    }

    public IDataStore Store => new PostgreSqlDataStore(ConnectionString);
}
