/*
 * Defines the names of privileges and rights as string constants, so callers compare against fixed
 * identifiers instead of literals. Privileges holds administrative capabilities such as managing
 * security, metadata, members or schedules. Rights holds view and edit permissions for each area,
 * plus a few management and roadmap entries. Neither class has state or methods, and every
 * constant's value is its own name except one in Rights.
 */
namespace ElviRa
{
    public class Privileges {
        public const string ManageSecurity = "ManageSecurity";
        public const string ManageMeta = "ManageMeta";
        public const string ManageConfig = "ManageConfig";
        public const string ManageTags = "ManageTags";
        public const string BroadcastMessage = "BroadcastMessage";
        public const string ManageMembers = "ManageMembers";
        public const string ManageRoles = "ManageRoles";
        public const string ManageLists = "ManageLists";
        public const string ManageLinks = "ManageLinks";
        public const string ManageNotes = "ManageNotes";
        public const string ManageScopeLabels = "ManageScopeLabels";
        public const string ManageMemberLabels = "ManageMemberLabels";
        public const string ManageVersionLabels = "ManageVersionLabels";
        public const string ManageAttachments = "ManageAttachments";
        public const string ManageTestIntegration = "ManageTestIntegration";
        public const string ManageChangeSets = "ManageChangeSets";
        public const string ManageTeams = "ManageTeams";
        public const string ManageBuildProjects = "ManageBuildProjects";
        public const string UpdateIntegrations = "UpdateIntegrations";
        public const string ManageSchedules = "ManageSchedules";
        /// <summary>
        /// Parallels IgnoreBaseRights in Rights, but the two strings differ, so one cannot stand in
        /// for the other.
        /// </summary>
        public const string IgnoreBasePrivileges = "IgnoreBasePrivileges";
    }
    public class Rights {
		/// <summary>
		/// Each View right in this block has an Edit counterpart in the next block, which also adds
		/// Edit rights with no View pair, such as EditRoom, EditStrategicThemes and EditBudgets.
		/// </summary>
		public const string ViewScope = "ViewScope";
		public const string ViewThemes = "ViewThemes";
		public const string ViewStories = "ViewStories";
		public const string ViewTasks = "ViewTasks";
		public const string ViewTests = "ViewTests";
		public const string ViewActuals = "ViewActuals";
		public const string ViewIssues = "ViewIssues";
		public const string ViewRequests = "ViewRequests";
		public const string ViewDefects = "ViewDefects";
		public const string ViewRetrospectives = "ViewRetrospectives";
		public const string ViewGoals = "ViewGoals";
		public const string ViewCapacities = "ViewCapacities";
        public const string ViewRegressionTests = "ViewRegressionTests";


		public const string EditScope = "EditScope";
		public const string EditRoom = "EditRoom";
		public const string EditThemes = "EditThemes";
		public const string EditStories = "EditStories";
		public const string EditTasks = "EditTasks";
		public const string EditTests = "EditTests";
		public const string EditActuals = "EditActuals";
		public const string EditIssues = "EditIssues";
		/// <summary>
		/// Unlike the other constants, the value here is not the constant's name: checks for
		/// EditRequests compare against the string GeneralWrite.
		/// </summary>
		public const string EditRequests = "GeneralWrite";
		public const string EditDefects = "EditDefects";
		public const string EditRetrospectives = "EditRetrospectives";
		public const string EditGoals = "EditGoals";
		public const string EditCapacities = "EditCapacities";
		public const string EditRegressionTests = "EditRegressionTests";
		public const string EditStrategicThemes = "EditStrategicThemes";
        public const string EditBudgets = "EditBudgets";
        
        /// <summary>
        /// ManageSchedules, ManageSecurity and ManageConfig carry the same strings as the constants
        /// of those names in Privileges, so either class's constant matches the same value.
        /// </summary>
        public const string ManageSchedules = "ManageSchedules";
		public const string ManageSecurity = "ManageSecurity";
		public const string ManageConfig = "ManageConfig";
		public const string OwnAssets = "OwnAssets";

		public const string ViewRoadmap = "ViewRoadmap";
		public const string EditRoadmap = "EditRoadmap";

        public const string IgnoreBaseRights = "IgnoreBaseRights";

        public const string EditMilestones = "EditMilestones";
    }

}
