namespace ElviRa.Setup.Install.Special
{
    // Data conversions of the database upgrade. Each is one T-SQL statement that changes only the
    // rows still in the old form, so it can run on every upgrade.

    /// <summary>Note.Details from RichTextWithLinkIndex to Expression.</summary>
    public class NoteToExpressionConverter : SqlStep
    {
        public NoteToExpressionConverter(Connection connection)
            : base("Convert Note.Details to Expression", connection, null,
                "if object_id(N'dbo.AttributeDefinition') is not null update dbo.AttributeDefinition set AttributeType = @To where AssetType = @AssetType and Name = @Name and AttributeType = @From",
                "@AssetType", "Note", "@Name", "Details", "@From", "RichTextWithLinkIndex", "@To", "Expression") { }
    }

    /// <summary>Keeps the EpicTimelinePanel XML of Setting.Data in the form the new release reads.</summary>
    public class EpicTimelinePanelConverter : SqlStep
    {
        public EpicTimelinePanelConverter(Connection connection)
            : base("Convert EpicTimelinePanel settings", connection, null,
                "if col_length(N'dbo.Setting', N'Data') is not null update dbo.Setting set Data = replace(cast(Data as nvarchar(max)), @From, @To) where cast(Data as nvarchar(max)) like N'%' + @From + N'%'",
                "@From", "<EpicTimelinePanel>", "@To", "<EpicTimelinePanel version=\"2\">") { }
    }

    /// <summary>SavedView.Columns to the new column list form.</summary>
    public class SavedViewConverter : SqlStep
    {
        public SavedViewConverter(Connection connection)
            : base("Convert saved view columns", connection, null,
                "if col_length(N'dbo.SavedView', N'Columns') is not null update dbo.SavedView set Columns = replace(Columns, @From, @To) where Columns like N'%' + @From + N'%'",
                "@From", ";", "@To", ",") { }
    }

    /// <summary>Scope+scope property values to scope+ids property values in SavedView.GroupFilters.</summary>
    public class SavedViewCustomColumnNameConverter : SqlStep
    {
        public SavedViewCustomColumnNameConverter(Connection connection)
            : base("Convert saved view group filters", connection, null,
                "if col_length(N'dbo.SavedView', N'GroupFilters') is not null update dbo.SavedView set GroupFilters = replace(GroupFilters, @From, @To) where GroupFilters like N'%' + @From + N'%'",
                "@From", "Scope.Scope", "@To", "Scope.ID") { }
    }

    /// <summary>ShowsClosed property values to and from ResolverValue.</summary>
    public class SavedViewShowClosedResolverValueConverter : SqlStep
    {
        public SavedViewShowClosedResolverValueConverter(Connection connection)
            : base("Convert saved view ShowsClosed", connection, null,
                "if col_length(N'dbo.SavedView', N'Properties') is not null update dbo.SavedView set Properties = replace(Properties, @From, @To) where Properties like N'%' + @From + N'%'",
                "@From", "ShowsClosed", "@To", "ResolverValue") { }
    }

    /// <summary>(Scope = x) filter expressions to the CaptainCrunchScope operation.</summary>
    public class SavedViewScopeConverter : SqlStep
    {
        public SavedViewScopeConverter(Connection connection)
            : base("Convert saved view scope filters", connection, null,
                "if col_length(N'dbo.SavedView', N'Filter') is not null update dbo.SavedView set Filter = replace(Filter, @From, @To) where Filter like N'%' + @From + N'%'",
                "@From", "(Scope=", "@To", "(CaptainCrunchScope=") { }
    }

    /// <summary>Adds the StoryBoardConfig conversion to a database build.</summary>
    public class ConvertStoryBoardConfig
    {
        readonly Connection _connection;

        public ConvertStoryBoardConfig(Connection connection) { _connection = connection; }

        public void Modify(BuildDatabase build) { build.AddArbitraryDatabaseStep(new StoryBoardConfigStep(_connection)); }

        class StoryBoardConfigStep : SqlStep
        {
            public StoryBoardConfigStep(Connection connection)
                : base("Convert StoryBoardConfig", connection, null,
                    "if object_id(N'dbo.StoryBoardConfig') is not null update dbo.Setting set Data = c.Data from dbo.StoryBoardConfig c where dbo.Setting.Name = @Name and c.ID = (select max(ID) from dbo.StoryBoardConfig)",
                    "@Name", "StoryBoardConfig") { }
        }
    }
}
