-- UCServer database schema (T-SQL). Run once when the database is created (Database.vb InitDbSql,
-- which splits this script on semicolons: keep them out of comments and literals).
-- Every table has a uniqueidentifier primary key Id (SystemPage's is text) and a Settings column
-- whose XML children are the entity's other fields.

CREATE TABLE Policy (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE [User] (Id uniqueidentifier NOT NULL PRIMARY KEY, ShortName nvarchar(100) NULL, Name nvarchar(100) NULL,
	PolicyId uniqueidentifier NULL, Password nvarchar(64) NULL, ClassType char(2) NULL, DeviceId uniqueidentifier NULL,
	Mobile nvarchar(50) NULL, Deleted bit NOT NULL DEFAULT 0, Settings ntext NULL);

CREATE TABLE Enterprise (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, Local bit NOT NULL DEFAULT 0,
	Domain nvarchar(100) NULL, Settings ntext NULL);

CREATE TABLE SystemPage (Id nvarchar(50) NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, Settings ntext NULL);

CREATE TABLE Site (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Equipment (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL,
	ClassType char(2) NULL, Service nvarchar(100) NULL, SiteId uniqueidentifier NULL, EnterpriseId uniqueidentifier NULL,
	Remote bit NOT NULL DEFAULT 0, AutoDevices bit NOT NULL DEFAULT 0, LocationAreaId int NULL, Settings ntext NULL);

CREATE TABLE Device (Id uniqueidentifier NOT NULL PRIMARY KEY, ShortName nvarchar(50) NULL, Name nvarchar(100) NULL,
	ClassType char(2) NULL, EquipmentId uniqueidentifier NULL, EnterpriseId uniqueidentifier NULL, DDI nvarchar(50) NULL,
	Remote bit NOT NULL DEFAULT 0, Settings ntext NULL);

CREATE TABLE Computer (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ShortName nvarchar(100) NULL,
	Username nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Package (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, Version nvarchar(50) NULL,
	SendNew bit NOT NULL DEFAULT 0, Settings ntext NULL);

CREATE TABLE LinkComputerPackage (Id uniqueidentifier NOT NULL PRIMARY KEY, ComputerId uniqueidentifier NULL,
	PackageId uniqueidentifier NULL, Name nvarchar(100) NULL, Version nvarchar(50) NULL, InstalledDate datetime NULL, Settings ntext NULL);

CREATE TABLE Peer (Id uniqueidentifier NOT NULL PRIMARY KEY, ShortName nvarchar(100) NULL, Name nvarchar(100) NULL,
	Domain nvarchar(100) NULL, State nvarchar(20) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Directory (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Contact (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, Tel nvarchar(50) NULL,
	ClassType char(2) NULL, ForeignId nvarchar(50) NULL, DirectoryId uniqueidentifier NULL, Settings ntext NULL);

CREATE TABLE Company (Id uniqueidentifier NOT NULL PRIMARY KEY, DisplayName nvarchar(255) NULL, Company nvarchar(100) NULL,
	Contact nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE CompanyWord (Id uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID(), CompanyId uniqueidentifier NULL,
	Word nvarchar(50) NULL, ClassType char(2) NULL);

CREATE TABLE ExtraData (Id uniqueidentifier NOT NULL PRIMARY KEY, EntityType char(2) NULL, Name nvarchar(100) NULL,
	Type nvarchar(50) NULL, Mode nvarchar(20) NULL, Server nvarchar(100) NULL, Domain nvarchar(100) NULL, Port int NULL,
	Information nvarchar(255) NULL, ForeignId nvarchar(50) NULL, Trusted bit NOT NULL DEFAULT 0, Remote bit NOT NULL DEFAULT 0,
	ContactType nvarchar(20) NULL, [Match] nvarchar(255) NULL, [Replace] nvarchar(255) NULL, Settings ntext NULL);

CREATE TABLE Statistic (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, Entity nvarchar(50) NULL,
	Calculation nvarchar(20) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Folder (Id uniqueidentifier NOT NULL PRIMARY KEY, UserId uniqueidentifier NULL, ClassType char(2) NULL,
	Name nvarchar(100) NULL, Settings ntext NULL);

CREATE TABLE Message (Id uniqueidentifier NOT NULL PRIMARY KEY, Created datetime NULL, Sent datetime NULL,
	ThreadMessageId uniqueidentifier NULL, Unread bit NOT NULL DEFAULT 0, ClassType char(2) NULL, FolderId uniqueidentifier NULL,
	CreateUserId uniqueidentifier NULL, UserId uniqueidentifier NULL, Destination nvarchar(1000) NULL,
	ReplyAddress nvarchar(255) NULL, Settings ntext NULL);

CREATE TABLE [Group] (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ShortName nvarchar(20) NULL,
	ClassType char(2) NULL, ParentGroupId uniqueidentifier NULL, Settings ntext NULL);

CREATE TABLE LinkGroupEntity (Id uniqueidentifier NOT NULL PRIMARY KEY, GroupId uniqueidentifier NULL, EntityId uniqueidentifier NULL, Settings ntext NULL);

CREATE TABLE LinkSkillEntity (Id uniqueidentifier NOT NULL PRIMARY KEY, SkillId uniqueidentifier NULL, EntityId uniqueidentifier NULL, Settings ntext NULL);

CREATE TABLE LinkPolicyEntity (Id uniqueidentifier NOT NULL PRIMARY KEY, PolicyId uniqueidentifier NULL, EntityId uniqueidentifier NULL, Settings ntext NULL);

CREATE TABLE CallHistory (Id uniqueidentifier NOT NULL PRIMARY KEY, Start datetime NULL, Finish datetime NULL, DurationTotal int NULL,
	ClassType char(2) NULL, Trunk nvarchar(50) NULL, [External] bit NOT NULL DEFAULT 0, Recorded bit NOT NULL DEFAULT 0,
	CallerTel nvarchar(50) NULL, CalledTel nvarchar(50) NULL, CallerContactId uniqueidentifier NULL, CalledContactId uniqueidentifier NULL,
	CallerUserId uniqueidentifier NULL, CalledUserId uniqueidentifier NULL, CallerDeviceId uniqueidentifier NULL, CalledDeviceId uniqueidentifier NULL,
	EquipmentId uniqueidentifier NULL, Flag char(1) NULL, Settings ntext NULL);

CREATE TABLE ConnectionHistory (Id uniqueidentifier NOT NULL PRIMARY KEY, CallHistoryId uniqueidentifier NULL, CallId uniqueidentifier NULL,
	Start datetime NULL, Finish datetime NULL, DurationTotal int NULL, ClassType char(2) NULL, Direction nvarchar(20) NULL,
	DeviceId uniqueidentifier NULL, UserId uniqueidentifier NULL, ContactTel nvarchar(50) NULL, TrunkId nvarchar(50) NULL,
	HostCallId nvarchar(100) NULL, Flag char(1) NULL, Settings ntext NULL);

CREATE TABLE SessionHistory (Id uniqueidentifier NOT NULL PRIMARY KEY, UserId uniqueidentifier NULL, DeviceId uniqueidentifier NULL,
	Start datetime NULL, Finish datetime NULL, DurationTotal int NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE AcdSessionHistory (Id uniqueidentifier NOT NULL PRIMARY KEY, UserId uniqueidentifier NULL, DeviceId uniqueidentifier NULL,
	SkillId uniqueidentifier NULL, Start datetime NULL, Finish datetime NULL, DurationTotal int NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Skill (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Service (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Media (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Deleted bit NOT NULL DEFAULT 0, Settings ntext NULL);

CREATE TABLE Campaign (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE CampaignQueue (Id uniqueidentifier NOT NULL PRIMARY KEY, CampaignId uniqueidentifier NULL, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE CostCode (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Callback (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE AddressBook (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Task (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Deleted bit NOT NULL DEFAULT 0, Settings ntext NULL);

CREATE TABLE Questionnaire (Id uniqueidentifier NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, ClassType char(2) NULL, Settings ntext NULL);

CREATE TABLE Survey (Id uniqueidentifier NOT NULL PRIMARY KEY, QuestionnaireId uniqueidentifier NULL, Name nvarchar(100) NULL,
	ClassType char(2) NULL, Deleted bit NOT NULL DEFAULT 0, Settings ntext NULL);

CREATE TABLE SurveyRecord (Id uniqueidentifier NOT NULL PRIMARY KEY, SurveyId uniqueidentifier NULL, CallHistoryId uniqueidentifier NULL,
	ClassType char(2) NULL, Settings ntext NULL);
