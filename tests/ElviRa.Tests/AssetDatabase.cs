using System;
using ElviRa.Data;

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
        PostgreSqlSchema.Load(ConnectionString);
    }

    public IDataStore Store => new PostgreSqlDataStore(ConnectionString);
}
