-- Metadata database of an Ad Hoc reporting instance, MySQL/MariaDB dialect.
-- Creates every table ahMetadata and ahUpgradeJAVA read and the rows the code expects
-- (organization 1 "Default", role 1, user "Admin", permissions, rights, data formats, templates).
-- Every statement can run again on an existing database: tables are created only when missing
-- and seed rows are inserted only when their key is free.
-- The server must run with lower_case_table_names=1, because the code spells some tables in
-- several cases (Role/ROLE, Columns/COLUMNS, UserReport/USERREPORT).

CREATE TABLE IF NOT EXISTS `SourceDatabase` (
  `DatabaseID` INT NOT NULL,
  `Description` VARCHAR(255) NULL,
  PRIMARY KEY (`DatabaseID`));

CREATE TABLE IF NOT EXISTS `SystemSettings` (
  `DatabaseID` INT NOT NULL DEFAULT 0,
  `SettingName` VARCHAR(100) NOT NULL,
  `SettingValue` VARCHAR(4000) NULL,
  PRIMARY KEY (`DatabaseID`, `SettingName`));

CREATE TABLE IF NOT EXISTS `UserGroups` (
  `GroupID` INT NOT NULL AUTO_INCREMENT,
  `GroupName` VARCHAR(255) NOT NULL,
  `Description` VARCHAR(255) NULL,
  `DefaultTheme` VARCHAR(255) NULL,
  PRIMARY KEY (`GroupID`));

CREATE TABLE IF NOT EXISTS `Users` (
  `UserID` INT NOT NULL AUTO_INCREMENT,
  `UserName` VARCHAR(255) NOT NULL,
  `FirstName` VARCHAR(255) NULL,
  `LastName` VARCHAR(255) NULL,
  `Email` VARCHAR(255) NULL,
  `Password` VARCHAR(255) NULL,
  `Locked` TINYINT NOT NULL DEFAULT 0,
  `GroupID` INT NOT NULL DEFAULT 1,
  `LastPasswordChange` DATETIME NULL,
  `DefaultTheme` VARCHAR(255) NULL,
  PRIMARY KEY (`UserID`),
  INDEX `Users_GroupIDIdx` (`GroupID`));

CREATE TABLE IF NOT EXISTS `Role` (
  `RoleID` INT NOT NULL AUTO_INCREMENT,
  `RoleName` VARCHAR(64) NOT NULL,
  `Description` VARCHAR(255) NULL,
  `ProductType` VARCHAR(10) NULL,
  PRIMARY KEY (`RoleID`));

CREATE TABLE IF NOT EXISTS `Permissions` (
  `PermissionID` INT NOT NULL AUTO_INCREMENT,
  `Permission` VARCHAR(255) NOT NULL,
  `Description` VARCHAR(255) NULL,
  PRIMARY KEY (`PermissionID`));

CREATE TABLE IF NOT EXISTS `Rights` (
  `RightID` INT NOT NULL AUTO_INCREMENT,
  `RightName` VARCHAR(50) NOT NULL,
  `Description` VARCHAR(255) NULL,
  PRIMARY KEY (`RightID`));

CREATE TABLE IF NOT EXISTS `PermissionRights` (
  `PermissionID` INT NOT NULL,
  `RightID` INT NOT NULL,
  PRIMARY KEY (`PermissionID`, `RightID`));

CREATE TABLE IF NOT EXISTS `RolePermissions` (
  `RoleID` INT NOT NULL,
  `PermissionID` INT NOT NULL,
  PRIMARY KEY (`RoleID`, `PermissionID`));

CREATE TABLE IF NOT EXISTS `UserRoles` (
  `UserID` INT NOT NULL,
  `RoleID` INT NOT NULL,
  PRIMARY KEY (`UserID`, `RoleID`));

CREATE TABLE IF NOT EXISTS `UserGroupRoles` (
  `GroupID` INT NOT NULL,
  `RoleID` INT NOT NULL,
  PRIMARY KEY (`GroupID`, `RoleID`));

CREATE TABLE IF NOT EXISTS `RoleDatabases` (
  `RoleID` INT NOT NULL,
  `DatabaseID` INT NOT NULL,
  PRIMARY KEY (`RoleID`, `DatabaseID`));

-- Type: U table, V view, VV virtual view, E catalog, SP stored procedure.
CREATE TABLE IF NOT EXISTS `Objects` (
  `ObjectID` INT NOT NULL AUTO_INCREMENT,
  `DatabaseID` INT NOT NULL,
  `ObjectName` VARCHAR(255) NOT NULL,
  `ObjectSchema` VARCHAR(255) NULL,
  `Type` VARCHAR(2) NOT NULL DEFAULT 'U',
  `Description` VARCHAR(255) NULL,
  `ObjectAlias` VARCHAR(255) NULL,
  `Definition` MEDIUMTEXT NULL,
  `HideObject` TINYINT NOT NULL DEFAULT 0,
  `Explanation` VARCHAR(4000) NULL,
  `ExplanationID` INT DEFAULT 0,
  `IsCatalogue` TINYINT DEFAULT 1,
  PRIMARY KEY (`ObjectID`),
  INDEX `Objects_DatabaseIDIdx` (`DatabaseID`));

-- ColumnType: D database column, V virtual view column, E catalog column, U user-defined.
CREATE TABLE IF NOT EXISTS `Columns` (
  `ColumnID` INT NOT NULL AUTO_INCREMENT,
  `ObjectID` INT NOT NULL,
  `ColumnName` VARCHAR(255) NOT NULL,
  `Description` VARCHAR(255) NULL,
  `ColumnAlias` VARCHAR(255) NULL,
  `ColumnType` VARCHAR(2) NOT NULL DEFAULT 'D',
  `Definition` VARCHAR(4000) NULL,
  `DataType` INT NOT NULL DEFAULT 200,
  `CharacterMaxLen` INT NOT NULL DEFAULT 0,
  `NumericPrecision` INT NOT NULL DEFAULT 0,
  `NumericScale` INT NOT NULL DEFAULT 0,
  `HideColumn` TINYINT DEFAULT 0,
  `Explanation` VARCHAR(4000) NULL,
  `ExplanationID` INT NOT NULL DEFAULT 0,
  `Presentation` VARCHAR(4000) NULL,
  `DisplayFormat` VARCHAR(255) NULL,
  `Alignment` VARCHAR(20) NULL,
  `LinkRptID` INT NOT NULL DEFAULT 0,
  `LinkURL` VARCHAR(1000) NULL,
  `FrameID` VARCHAR(50) NULL,
  `ColumnOrder` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`ColumnID`),
  INDEX `Columns_ObjectIDIdx` (`ObjectID`));

-- Only restrictions are stored: an object without a row is fully accessible (2), a row holds
-- 0 (none) or 1 (limited). A column without a row is accessible (1), a row holds 0 (none).
CREATE TABLE IF NOT EXISTS `RoleObjects` (
  `RoleID` INT NOT NULL,
  `ObjectID` INT NOT NULL,
  `AccessType` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`RoleID`, `ObjectID`));

CREATE TABLE IF NOT EXISTS `RoleColumns` (
  `RoleID` INT NOT NULL,
  `ColumnID` INT NOT NULL,
  `AccessType` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`RoleID`, `ColumnID`));

-- JoinType: 0 manual, 1 automatic.
CREATE TABLE IF NOT EXISTS `JoinRelation` (
  `JoinRelationID` INT NOT NULL AUTO_INCREMENT,
  `DatabaseID` INT NOT NULL,
  `ObjectID1` INT NOT NULL,
  `ObjectID2` INT NOT NULL,
  `Relation` VARCHAR(50) NOT NULL,
  `RelationName` VARCHAR(255) NULL,
  `ObjectLabel1` VARCHAR(255) NULL,
  `ObjectLabel2` VARCHAR(255) NULL,
  `JoinType` TINYINT NOT NULL DEFAULT 0,
  `HideJoin` TINYINT DEFAULT 0,
  `AutoReverse` TINYINT DEFAULT 1,
  `Description` VARCHAR(255) NULL,
  PRIMARY KEY (`JoinRelationID`));

CREATE TABLE IF NOT EXISTS `JoinRelationDetails` (
  `JoinRelationDetailsID` INT NOT NULL AUTO_INCREMENT,
  `JoinRelationID` INT NOT NULL,
  `ColumnID1` INT NOT NULL,
  `ColumnID2` INT NOT NULL,
  PRIMARY KEY (`JoinRelationDetailsID`),
  INDEX `JoinRelationDetails_RelIdx` (`JoinRelationID`));

-- Cascading filters: a filter is a chain of levels over columns of one database.
CREATE TABLE IF NOT EXISTS `CascadingFilters` (
  `FilterID` INT NOT NULL AUTO_INCREMENT,
  `DatabaseID` INT NOT NULL,
  `FilterName` VARCHAR(255) NOT NULL,
  `Description` VARCHAR(255) NULL,
  `ObjectID` INT NOT NULL,
  `ColumnID` INT NOT NULL,
  `JoinRelationID` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`FilterID`));

CREATE TABLE IF NOT EXISTS `CascadingFilterDetails` (
  `FilterDetailID` INT NOT NULL AUTO_INCREMENT,
  `FilterID` INT NOT NULL,
  `FilterColumnID` INT NULL,
  `DisplayColumnID` INT NOT NULL,
  `ValueColumnID` INT NOT NULL,
  `FilterOrder` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`FilterDetailID`));

-- FolderType: 1 personal (UserID), 2 organization (GroupID), 3 global.
CREATE TABLE IF NOT EXISTS `Folders` (
  `FolderID` INT NOT NULL AUTO_INCREMENT,
  `FolderName` VARCHAR(255) NOT NULL,
  `ParentFolderID` INT NOT NULL DEFAULT 0,
  `FolderType` INT NOT NULL DEFAULT 1,
  `UserID` INT NOT NULL DEFAULT 0,
  `GroupID` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`FolderID`));

CREATE TABLE IF NOT EXISTS `UserReport` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `UserID` INT NOT NULL,
  `ModifiedUserID` INT NULL,
  `ParentFolderID` INT NOT NULL DEFAULT 0,
  `FolderType` INT NOT NULL DEFAULT 1,
  `OwnerGroupID` INT NOT NULL DEFAULT 1,
  `ReportName` VARCHAR(255) NULL,
  `PhysicalName` VARCHAR(255) NULL,
  `Description` VARCHAR(1000) NULL,
  `ExpirationDate` DATETIME NULL,
  `DatabaseID` INT NOT NULL DEFAULT 0,
  `Dashboard` TINYINT NOT NULL DEFAULT 0,
  `Mobile` TINYINT DEFAULT 0,
  `ReportGUID` VARCHAR(100) NULL,
  `Version` VARCHAR(20) NULL,
  `Broken` TINYINT NOT NULL DEFAULT 0,
  `BreakType` INT NOT NULL DEFAULT 0,
  `BreakReason` INT NOT NULL DEFAULT 0,
  `BreakMessage` VARCHAR(4000) NULL,
  `UsedDatabases` VARCHAR(255) NULL,
  `UsedObjects` VARCHAR(4000) NULL,
  `UsedColumns` TEXT NULL,
  `UsedRelationships` VARCHAR(255) NULL,
  `UsedCascadingFilters` VARCHAR(255) NULL,
  `UsedClasses` VARCHAR(255) NULL,
  `UsedFormats` VARCHAR(255) NULL,
  `CreatedDate` DATETIME NULL,
  `ModifiedDate` DATETIME NULL,
  PRIMARY KEY (`ID`));

CREATE TABLE IF NOT EXISTS `ReportSchedules` (
  `ReportScheduleID` INT NOT NULL AUTO_INCREMENT,
  `ReportID` INT NOT NULL,
  `UserID` INT NOT NULL,
  `ModifiedUserID` INT NULL,
  `TaskName` VARCHAR(255) NULL,
  `TaskID` VARCHAR(100) NULL,
  `Server` VARCHAR(255) NULL,
  `Method` TINYINT NULL,
  `OutputFormat` INT NOT NULL DEFAULT 0,
  `Archive` TINYINT NOT NULL DEFAULT 0,
  `Subscribed` TINYINT NOT NULL DEFAULT 0,
  `Broken` TINYINT NOT NULL DEFAULT 0,
  `AttachmentFilename` VARCHAR(255) NULL,
  PRIMARY KEY (`ReportScheduleID`));

-- Ask parameters saved with a report, and the values they were saved with.
CREATE TABLE IF NOT EXISTS `ReportParameters` (
  `ParameterID` INT NOT NULL AUTO_INCREMENT,
  `ReportID` INT NOT NULL,
  `ColumnID` INT NOT NULL DEFAULT 0,
  `Operator` VARCHAR(50) NULL,
  `ParamType` TINYINT DEFAULT 0,
  `ParamName` VARCHAR(128) NULL,
  `ParameterName` VARCHAR(255) NULL,
  `ParamDisplayName` VARCHAR(255) NULL,
  PRIMARY KEY (`ParameterID`));

CREATE TABLE IF NOT EXISTS `ParameterValues` (
  `ParameterValueID` INT NOT NULL AUTO_INCREMENT,
  `ParameterID` INT NOT NULL,
  `ParamValue` VARCHAR(4000) NULL,
  `ParamValueType` TINYINT DEFAULT 0,
  PRIMARY KEY (`ParameterValueID`));

-- Admin parameters of an object: ParamType 0 fixed filter, 1 required editable filter,
-- 2 stored procedure argument.
CREATE TABLE IF NOT EXISTS `ObjectParameters` (
  `ObjectParameterID` INT NOT NULL AUTO_INCREMENT,
  `ObjectID` INT NOT NULL,
  `ColumnID` INT NOT NULL DEFAULT 0,
  `Operator` VARCHAR(50) NULL,
  `ParamValue` VARCHAR(4000) NULL,
  `ParamValue2` VARCHAR(4000) NULL,
  `ParamOrder` INT NOT NULL DEFAULT 0,
  `ParamType` TINYINT DEFAULT 0,
  `ParamName` VARCHAR(128) NULL,
  `ParamCaption` VARCHAR(128) NULL,
  `ParamDataType` VARCHAR(20) NULL,
  `ParamDirection` TINYINT DEFAULT 0,
  PRIMARY KEY (`ObjectParameterID`));

-- Link from a column to the report Columns.LinkRptID: each row passes one value to a parameter of
-- the linked report. ParameterSourceType 0: ParameterSource is a ColumnID of the same object;
-- 1: a literal.
CREATE TABLE IF NOT EXISTS `LinkParameters` (
  `LinkParameterID` INT NOT NULL AUTO_INCREMENT,
  `ColumnID` INT NOT NULL,
  `ParameterName` VARCHAR(255) NOT NULL,
  `ParamDisplayName` VARCHAR(255) NULL,
  `ParameterSourceType` TINYINT NOT NULL DEFAULT 0,
  `ParameterSource` VARCHAR(4000) NULL,
  PRIMARY KEY (`LinkParameterID`));

CREATE TABLE IF NOT EXISTS `SessionParameters` (
  `SessionParameterID` INT NOT NULL AUTO_INCREMENT,
  `ParameterName` VARCHAR(255) NOT NULL,
  `DefaultValue` VARCHAR(4000) NULL,
  `DataTypeCategory` INT DEFAULT 2,
  PRIMARY KEY (`SessionParameterID`));

CREATE TABLE IF NOT EXISTS `UserGroupSessions` (
  `UserGroupSessionID` INT NOT NULL AUTO_INCREMENT,
  `GroupID` INT NOT NULL,
  `SessionParameterID` INT NOT NULL,
  `SessionParameterValue` VARCHAR(4000) NOT NULL,
  PRIMARY KEY (`UserGroupSessionID`));

CREATE TABLE IF NOT EXISTS `UserSessions` (
  `UserSessionID` INT NOT NULL AUTO_INCREMENT,
  `UserID` INT NOT NULL,
  `SessionParameterID` INT NOT NULL,
  `SessionParameterValue` VARCHAR(4000) NOT NULL,
  PRIMARY KEY (`UserSessionID`),
  INDEX `US_UserIDIdx` (`UserID`),
  INDEX `US_SessionParameterIDIdx` (`SessionParameterID`));

-- Session values a report run received from outside the metadata (external session parameters).
CREATE TABLE IF NOT EXISTS `ReportSessionParameters` (
  `ReportSessionParameterID` INT NOT NULL AUTO_INCREMENT,
  `ReportID` INT NOT NULL,
  `UserID` INT NOT NULL,
  `ParamName` VARCHAR(255) NOT NULL,
  `ParamValue` VARCHAR(4000) NULL,
  PRIMARY KEY (`ReportSessionParameterID`));

-- Presentation styles (appearance classes).
CREATE TABLE IF NOT EXISTS `Classes` (
  `ClassID` INT NOT NULL AUTO_INCREMENT,
  `Class` VARCHAR(255) NOT NULL,
  `FriendlyName` VARCHAR(255) NOT NULL,
  `Description` VARCHAR(255) NULL,
  PRIMARY KEY (`ClassID`));

CREATE TABLE IF NOT EXISTS `DataFormats` (
  `FormatID` INT NOT NULL AUTO_INCREMENT,
  `FormatKey` VARCHAR(50) NULL,
  `FormatName` VARCHAR(50) NOT NULL,
  `Format` VARCHAR(255) NOT NULL,
  `Internal` TINYINT NOT NULL DEFAULT 0,
  `AppliesTo` INT NOT NULL DEFAULT 0,
  `Explanation` VARCHAR(255) NULL,
  `ExampleBefore` VARCHAR(50) NULL,
  `ExampleAfter` VARCHAR(50) NULL,
  `IsAvailable` TINYINT NOT NULL DEFAULT 1,
  `SortOrder` INT DEFAULT 0,
  PRIMARY KEY (`FormatID`));

CREATE TABLE IF NOT EXISTS `Templates` (
  `TemplateID` INT(10) NOT NULL AUTO_INCREMENT,
  `TemplateName` VARCHAR(255) NULL,
  `TemplateKey` VARCHAR(50) NULL,
  `TemplateType` TINYINT(3) NOT NULL DEFAULT 0,
  `Description` VARCHAR(255) NULL,
  `OwnerID` INT(10) NULL,
  `UsedObjects` VARCHAR(255) NULL,
  `UsedColumns` VARCHAR(6000) NULL,
  `IsDefault` TINYINT(3) NOT NULL DEFAULT 0,
  `IsAvailable` TINYINT(3) NOT NULL DEFAULT 1,
  `SortOrder` INT(10) NULL,
  `RightName` VARCHAR(100) NULL,
  PRIMARY KEY (`TemplateID`),
  INDEX `Templates_TemplateTypeIdx` (`TemplateType`));

CREATE TABLE IF NOT EXISTS `Categories` (
  `CategoryID` INT NOT NULL AUTO_INCREMENT,
  `DatabaseID` INT NOT NULL,
  `CategoryName` VARCHAR(100) NOT NULL,
  `Description` VARCHAR(255) NULL,
  PRIMARY KEY (`CategoryID`));

CREATE TABLE IF NOT EXISTS `CategoryObjects` (
  `CategoryID` INT NOT NULL,
  `ObjectID` INT NOT NULL,
  PRIMARY KEY (`CategoryID`, `ObjectID`),
  INDEX `CategoryObjects_CategoryIDIdx` (`CategoryID`),
  INDEX `CategoryObjects_ObjectIDIdx` (`ObjectID`));

CREATE TABLE IF NOT EXISTS `UserProfile` (
  `UserProfileID` INT NOT NULL AUTO_INCREMENT,
  `UserID` INT NOT NULL,
  `PropertyName` VARCHAR(255) NOT NULL,
  `PropertyValue` VARCHAR(4000) NULL,
  PRIMARY KEY (`UserProfileID`));

CREATE TABLE IF NOT EXISTS `ErrorLog` (
  `ErrorLogID` INT NOT NULL AUTO_INCREMENT,
  `LogDate` DATETIME NOT NULL,
  `Source` VARCHAR(255) NULL,
  `Message` VARCHAR(4000) NULL,
  `StackTrace` TEXT NULL,
  `Handled` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`ErrorLogID`));

-- Seed rows ------------------------------------------------------------------------------------

INSERT IGNORE INTO `UserGroups` (`GroupID`, `GroupName`, `Description`) VALUES
  (1, 'Default', 'Default organization');

INSERT IGNORE INTO `Role` (`RoleID`, `RoleName`, `Description`, `ProductType`) VALUES
  (1, 'System Admin', 'Full access to every area of the application.', 'AH');

-- The password "password" in the form ahUtility.sGetPasswordHash100 gives.
INSERT IGNORE INTO `Users` (`UserID`, `UserName`, `FirstName`, `LastName`, `Email`, `Password`, `Locked`, `GroupID`, `LastPasswordChange`) VALUES
  (1, 'Admin', 'System', 'Administrator', '', '[ahfuiU5UnBX4y3CNW2awzhsSIoasrfPm]', 0, 1, NOW());

INSERT IGNORE INTO `UserRoles` (`UserID`, `RoleID`) VALUES (1, 1);
INSERT IGNORE INTO `UserGroupRoles` (`GroupID`, `RoleID`) VALUES (1, 1);

INSERT IGNORE INTO `Permissions` (`PermissionID`, `Permission`, `Description`) VALUES
  (1, 'System Administrator', 'All rights of the application.'),
  (2, 'Report Design', 'Create and modify reports with the Report Builder.'),
  (3, 'Report Viewing', 'View and run reports.'),
  (12, 'Administer Organization', 'Allow admin rights in report management area plus user management in configuration for the organization.');

INSERT IGNORE INTO `Rights` (`RightID`, `RightName`, `Description`) VALUES
  (1, 'C_MUG', 'Manage Organizations'),
  (2, 'RM_MUG', 'Manage Organization reports'),
  (3, 'RM_VLR', 'View reports in Global Reports area'),
  (4, 'RM_MLR', 'Create/Modify/Delete reports from Global Reports area'),
  (5, 'RM_MLF', 'Create/Modify/Delete folders from Global Reports area'),
  (6, 'RM_RLR', 'Rename reports from Global Reports area'),
  (7, 'RM_WLR', 'Allow access to Web Studio from Global Reports area'),
  (8, 'RB_CTB', 'Create crosstab reports'),
  (9, 'RB_BCT', 'Create bar charts'),
  (10, 'RB_PCT', 'Create pie charts'),
  (11, 'RB_XLS', 'Export reports to Excel'),
  (12, 'RB_WRD', 'Export reports to Word'),
  (13, 'RB_PDF', 'Export reports to PDF');

INSERT IGNORE INTO `PermissionRights` (`PermissionID`, `RightID`) VALUES
  (1, 1), (1, 2), (1, 3), (1, 4), (1, 5), (1, 6), (1, 7), (1, 8), (1, 9), (1, 10), (1, 11), (1, 12), (1, 13),
  (2, 8), (2, 9), (2, 10), (2, 11), (2, 12), (2, 13),
  (3, 3), (3, 11), (3, 12), (3, 13),
  (12, 1), (12, 2);

INSERT IGNORE INTO `RolePermissions` (`RoleID`, `PermissionID`) VALUES (1, 1);

INSERT IGNORE INTO `DataFormats` (`FormatID`, `FormatKey`, `FormatName`, `Format`, `Internal`, `AppliesTo`, `Explanation`, `IsAvailable`, `SortOrder`) VALUES
  (1, 'GeneralNumber', 'General Number', 'General Number', 1, 9, 'Display number with no thousand separator.', 1, 1),
  (2, 'Currency', 'Currency', 'Currency', 1, 9, 'Display number with thousand separator, if appropriate; display two digits to the right of the decimal separator. Output is based on system locale settings.', 1, 2),
  (3, 'IntegerFormat', 'Integer', '#0', 1, 9, 'Display whole number. If zero, then ''0'' is shown as empty cell.', 1, 3),
  (4, 'Fixed', 'Fixed', 'Fixed', 1, 9, 'Display at least one digit to the left and two digits to the right of the decimal separator.', 1, 4),
  (5, 'Standard', 'Standard', 'Standard', 1, 9, 'Display number with thousand separator, at least one digit to the left and two digits to the right of the decimal separator.', 1, 5),
  (6, 'Percent', 'Percent', 'Percent', 1, 9, 'Display number multiplied by 100 with a percent sign (%) appended to the right; always display two digits to the right of the decimal separator.', 1, 6),
  (7, 'Scientific', 'Scientific', 'Scientific', 1, 9, 'Use standard scientific notation.', 1, 7),
  (8, 'TwoDigit', '2-digit place holder', '2-digit place holder', 1, 9, 'Display number without thousand separator, at least one digit to the left and two digits to the right of the decimal separator.', 1, 8),
  (9, 'ThreeDigit', '3-digit place holder', '3-digit place holder', 1, 9, 'Display number without thousand separator, at least one digit to the left and three digits to the right of the decimal separator.', 1, 9),
  (10, 'GeneralDate', 'General Date', 'General Date', 1, 10, 'Display a date and/or time. For real numbers, display a date and time.If there is no fractional part, display only a date. If there is no integer part, display time only. Date display is determined by your system settings.', 1, 10),
  (11, 'LongDate', 'Long Date', 'Long Date', 1, 10, 'Display a date according to your system''s long date format.', 1, 11),
  (12, 'MediumDate', 'Medium Date', 'Medium Date', 1, 10, 'Display a date using the medium date format appropriate for the language version of the host application.', 0, 12),
  (13, 'ShortDate', 'Short Date', 'Short Date', 1, 10, 'Display a date using your system''s short date format.', 1, 13),
  (14, 'LongTime', 'Long Time', 'Long Time', 1, 10, 'Display a time using your system''s long time format; includes hours, minutes, seconds.', 1, 14),
  (15, 'MediumTime', 'Medium Time', 'Medium Time', 1, 10, 'Display time in 12-hour format using hours and minutes and the AM/PM designator.', 0, 15),
  (16, 'ShortTime', 'Short Time', 'Short Time', 1, 10, 'Display a time using the 24-hour format, for example, 17:45.', 1, 16),
  (17, 'YesNo', 'Yes/No', 'Yes/No', 1, 12, 'Display No if number is 0; otherwise, display Yes.', 1, 17),
  (18, 'TrueFalse', 'True/False', 'True/False', 1, 12, 'Display False if number is 0; otherwise, display True.', 1, 18),
  (19, 'OnOff', 'On/Off', 'On/Off', 1, 12, 'Display Off if number is 0; otherwise, display On.', 1, 19),
  (20, 'PreserveLineFeeds', 'Preserve Line Feeds', 'Preserve Line Feeds', 1, 8, 'Displays text with carriage returns recognized.', 1, 20),
  (21, 'HTML', 'HTML', 'HTML', 2, 8, '''HTML'' preserves HTML tags so that they are not encoded - they are embedded rather than shown.', 1, 21);

INSERT IGNORE INTO `Templates` (`TemplateID`, `TemplateName`, `Description`, `IsDefault`, `SortOrder`, `RightName`) VALUES
  (1, 'Tabular Report with Header', 'Start with a tabular report with a header.', 0, 1, ''),
  (2, 'Tabular Report without Header', 'Start with a tabular report without a header or style.', 1, 2, ''),
  (3, 'Crosstab Report', 'Start with a crosstab, also known as a pivot table.', 0, 3, 'RB_CTB'),
  (4, 'Bar Chart', 'Start with a bar chart without header or style.', 0, 4, 'RB_BCT'),
  (5, 'Tabular Report with Chart', 'Start with a tabular report and a pie chart.', 0, 5, 'RB_PCT'),
  (6, 'Tabular Report with Export', 'Start with a tabular report with export to Excel, Word, and PDF.', 0, 6, 'RB_XLS,RB_WRD,RB_PDF');

INSERT IGNORE INTO `Classes` (`ClassID`, `Class`, `FriendlyName`, `Description`) VALUES
  (1, 'ThemeBold', 'Bold', 'Bold text'),
  (2, 'ThemeItalic', 'Italic', 'Italic text'),
  (3, 'ThemeAlignRight', 'Align Right', 'Right aligned text'),
  (4, 'ThemeTextNegative', 'Negative', 'Red text for negative values'),
  (5, 'ThemeTextPositive', 'Positive', 'Green text for positive values');
