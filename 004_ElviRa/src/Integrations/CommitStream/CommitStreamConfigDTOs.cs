/*
 * Declares how CommitStream settings are read and stored, and the shapes they travel in. The
 * storage returns the global config, the config of one team room looked up by its Oid token, the
 * admin bootstrap path and the asset-detail display settings, and saves either the global config
 * or a team room's mode. A mode object is built through CreateInstance or CreateDigest, so mode
 * holds one of the two constant strings.
 */
using System;

namespace ElviRa.Integrations.CommitStream
{
    public interface ICommitStreamConfigStorage
    {
        CommitStreamConfigDTO GetGlobalConfig();
        CommitStreamConfigDTO GetTeamRoomConfig(string teamRoomOidToken);
        void Save(CommitStreamConfigDTO config);
        void SaveTeamRoomConfig(CommitStreamConfigModeDTO config);
        string GetAdminBootstrapPath();
        CommitStreamAssetDetailConfigDTO GetAssetDetailConfig();
    }

    /// <summary>
    /// Global CommitStream settings; the lower-case names are those the settings are stored under.
    /// </summary>
    public class CommitStreamConfigDTO
    {
        public string serviceUrl { get; set; }
        public bool enabled { get; set; }
        public bool available { get; set; }
        public bool configured { get; set; }
        public Guid instanceId { get; set; }
        public Guid apiKey { get; set; }
        public CommitStreamConfigModeDTO configMode { get; set; }
    }

    /// <summary>
    /// How commits are shown: for the whole instance, or as a digest for one team room.
    /// </summary>
    public class CommitStreamConfigModeDTO
    {
        public const string Instance = "instance";
        public const string Digest = "digest";

        public string mode { get; set; }
        public string teamRoomOidToken { get; set; }

        public static CommitStreamConfigModeDTO CreateInstance()
        {
            return new CommitStreamConfigModeDTO { mode = Instance };
        }

        /// <summary>
        /// Only the digest form records a team room; CreateInstance leaves teamRoomOidToken null.
        /// </summary>
        public static CommitStreamConfigModeDTO CreateDigest(string teamRoomOidToken)
        {
            return new CommitStreamConfigModeDTO { mode = Digest, teamRoomOidToken = teamRoomOidToken };
        }
    }

    /// <summary>
    /// InstanceId and ApiKey are strings here, while CommitStreamConfigDTO holds the same values as
    /// Guids.
    /// </summary>
    public class CommitStreamAssetDetailConfigDTO
    {
        public bool Display { get; set; }
        public string AppUrl { get; set; }
        public string InstanceId { get; set; }
        public string ApiKey { get; set; }
    }
}
