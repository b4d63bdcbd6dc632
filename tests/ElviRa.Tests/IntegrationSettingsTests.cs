/*
 * Tests the configuration storages for the CommitStream and DeliveryInsights integrations. Both
 * keep their DTOs in a shared ConfigRepository and read service URLs and feature flags from
 * ConfigurationData. Each CommitStream call writes the URL setting before building a storage, so a
 * test can change the URL while the saved config stays in the repository. Availability depends on
 * the URL being present, and the enabled state also depends on a feature flag read at each
 * GetGlobalConfig.
 */
using System;
using ElviRa.DocumentStorage;
using ElviRa.Integrations.CommitStream;
using ElviRa.Integrations.DeliveryInsights;
using Xunit;

public class IntegrationSettingsTests
{
    private readonly ConfigRepository _repository = new ConfigRepository();
    private readonly ConfigurationData _settings = new ConfigurationData();

    private CommitStreamConfigStorage CommitStream(string serviceUrl)
    {
        _settings.Set("CommitStream.ServiceUrl", serviceUrl);
        return new CommitStreamConfigStorage(_repository, _settings);
    }

    [Fact]
    public void CommitStreamSettingsAreSavedAndReadBack()
    {
        var storage = CommitStream("https://commits.example.test");
        var fresh = storage.GetGlobalConfig();
        Assert.False(fresh.enabled);
        Assert.True(fresh.available);
        Assert.Equal(CommitStreamConfigModeDTO.Instance, fresh.configMode.mode);

        var config = new CommitStreamConfigDTO { enabled = true, instanceId = Guid.NewGuid(), apiKey = Guid.NewGuid() };
        storage.Save(config);
        // Save marks the caller's DTO as configured.
        Assert.True(config.configured);

        var read = storage.GetGlobalConfig();
        Assert.True(read.enabled && read.configured);
        Assert.Equal(config.instanceId, read.instanceId);
        Assert.NotNull(read.configMode);

        var detail = storage.GetAssetDetailConfig();
        Assert.True(detail.Display);
        // AppUrl and the bootstrap path are built by appending fixed paths to the service URL.
        Assert.Equal("https://commits.example.test/app?newStyling=true", detail.AppUrl);
        Assert.Equal(config.apiKey.ToString(), detail.ApiKey);
        Assert.Equal("https://commits.example.test/js/adminBootstrap2.js", storage.GetAdminBootstrapPath());
    }

    [Fact]
    public void CommitStreamIsDisabledWithoutServiceUrlOrFeatureFlag()
    {
        CommitStream("https://commits.example.test").Save(new CommitStreamConfigDTO { enabled = true, instanceId = Guid.NewGuid() });
        // A whitespace-only URL counts as missing, so the integration is unavailable and disabled
        // even though enabled was saved.
        var noUrl = CommitStream(" ").GetGlobalConfig();
        Assert.False(noUrl.available);
        Assert.False(noUrl.enabled);
        Assert.False(CommitStream(" ").GetAssetDetailConfig().Display);

        var storage = CommitStream("https://commits.example.test");
        // The flag is read on each GetGlobalConfig, so turning it off after saving hides the saved
        // enabled state.
        _settings.Set("IsCommitStreamEnabled", "false");
        Assert.False(storage.GetGlobalConfig().enabled);
    }

    [Fact]
    public void TeamRoomModeDefaultsToDigestUntilSaved()
    {
        var storage = CommitStream("https://commits.example.test");
        // A team room with nothing saved defaults to Digest and echoes the requested token; saving
        // one room leaves every other room at Digest.
        var digest = storage.GetTeamRoomConfig("TeamRoom:1");
        Assert.Equal(CommitStreamConfigModeDTO.Digest, digest.configMode.mode);
        Assert.Equal("TeamRoom:1", digest.configMode.teamRoomOidToken);

        storage.SaveTeamRoomConfig(new CommitStreamConfigModeDTO { mode = CommitStreamConfigModeDTO.Instance, teamRoomOidToken = "TeamRoom:1" });
        Assert.Equal(CommitStreamConfigModeDTO.Instance, storage.GetTeamRoomConfig("TeamRoom:1").configMode.mode);
        Assert.Equal(CommitStreamConfigModeDTO.Digest, storage.GetTeamRoomConfig("TeamRoom:2").configMode.mode);
    }

    [Fact]
    public void DeliveryInsightsSettingsFollowTheFeatureFlag()
    {
        var storage = new DeliveryInsightsConfigStorage(_repository, _settings);
        var fresh = storage.GetGlobalConfig();
        Assert.True(fresh.IsAvailable);
        Assert.False(fresh.IsEnabled);
        Assert.Equal(string.Empty, fresh.ContinuumInstanceUrl);

        // The saved IsAvailable of false is not kept, because availability reads back true.
        storage.Save(new DeliveryInsightsConfigDTO { IsEnabled = true, IsAvailable = false, ContinuumInstanceUrl = "https://ci.example.test" });
        var read = storage.GetGlobalConfig();
        Assert.True(read.IsAvailable && read.IsEnabled);
        Assert.Equal("https://ci.example.test", read.ContinuumInstanceUrl);

        _settings.Set("IsDeliveryStreamEnabled", "false");
        Assert.False(storage.GetGlobalConfig().IsEnabled);
    }
}
