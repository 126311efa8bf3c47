-- Context Manager schema for SQL Server and Azure SQL.
CREATE TABLE Application (PK_Application BIGINT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(200));
CREATE TABLE ApplicationVersion (PK_ApplicationVersion BIGINT IDENTITY(1,1) PRIMARY KEY, FK_Application BIGINT NOT NULL REFERENCES Application(PK_Application), Version NVARCHAR(50), PublishDate DATETIME2 NOT NULL, IsCurrent BIT NOT NULL);
CREATE TABLE ApplicationVersionFile (PK_ApplicationVersionFile BIGINT IDENTITY(1,1) PRIMARY KEY, FK_ApplicationVersion BIGINT NOT NULL REFERENCES ApplicationVersion(PK_ApplicationVersion), FileName NVARCHAR(260), FileContent VARBINARY(MAX));
CREATE TABLE ApplicationVersionReleaseNote (PK_ApplicationVersionReleaseNote BIGINT IDENTITY(1,1) PRIMARY KEY, Version NVARCHAR(50), Note NVARCHAR(MAX), CreatedDate DATETIME2 NOT NULL, LastModifiedDate DATETIME2 NOT NULL);
CREATE TABLE Company (PK_Company BIGINT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(200), BillingIdentifier NVARCHAR(100), AesHash NVARCHAR(500), MasterKey NVARCHAR(500), Active BIT NOT NULL, FK_ApplicationVersion BIGINT NULL REFERENCES ApplicationVersion(PK_ApplicationVersion));
CREATE TABLE DataServer (PK_DataServer BIGINT IDENTITY(1,1) PRIMARY KEY, FK_Company BIGINT NOT NULL REFERENCES Company(PK_Company), ConnectionInfo NVARCHAR(MAX), ReportingConnectionInfo NVARCHAR(MAX), FK_DataBaseProvider BIGINT NULL, Active BIT NOT NULL);
CREATE TABLE ImageServer (PK_ImageServer BIGINT IDENTITY(1,1) PRIMARY KEY, FK_Company BIGINT NOT NULL REFERENCES Company(PK_Company), ConnectionInfo NVARCHAR(MAX), ReportingConnectionInfo NVARCHAR(MAX), FK_DataBaseProvider BIGINT NULL, Active BIT NOT NULL, _Default BIT NOT NULL);
CREATE TABLE InternetServer (PK_InternetServer BIGINT IDENTITY(1,1) PRIMARY KEY, FK_Company BIGINT NOT NULL REFERENCES Company(PK_Company), ConnectionInfo NVARCHAR(MAX), FK_DataBaseProvider BIGINT NULL);
CREATE TABLE ConfigurationService (PK_ConfigurationService BIGINT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(200), Description NVARCHAR(500), Value NVARCHAR(MAX));
CREATE TABLE BackDoor (PK_BackDoor BIGINT IDENTITY(1,1) PRIMARY KEY, UserName NVARCHAR(200), Password NVARCHAR(200));
CREATE TABLE AutomatedTaskCatalog (PK_AutomatedTaskCatalog BIGINT PRIMARY KEY, TaskName NVARCHAR(200), ClassName NVARCHAR(300), SettingClassName NVARCHAR(300), AssemblyName NVARCHAR(300), SettingAssemblyName NVARCHAR(300), CreatedDate DATETIME2 NOT NULL, Active BIT NOT NULL);
CREATE TABLE AutomatedTaskScheduleType (PK_AutomatedTaskScheduleType BIGINT PRIMARY KEY, Name NVARCHAR(100), ClassName NVARCHAR(300), AssemblyName NVARCHAR(300));
CREATE TABLE AutomatedTaskPerCompany (PK_AutomatedTaskPerCompany BIGINT IDENTITY(1,1) PRIMARY KEY, FK_Company BIGINT NOT NULL REFERENCES Company(PK_Company), FK_AutomatedTaskCatalog BIGINT NOT NULL REFERENCES AutomatedTaskCatalog(PK_AutomatedTaskCatalog), FK_AutomatedTaskScheduleType BIGINT NOT NULL REFERENCES AutomatedTaskScheduleType(PK_AutomatedTaskScheduleType), ScheduleDefinitionXml NVARCHAR(MAX), ScheduleDescription NVARCHAR(500), NextRunDate DATETIME2 NULL, IsRunning BIT NOT NULL, Active BIT NULL);
CREATE TABLE AutomatedTaskExecutionLog (PK_AutomatedTaskExecutionLog BIGINT IDENTITY(1,1) PRIMARY KEY, FK_AutomatedTaskPerCompany BIGINT NOT NULL REFERENCES AutomatedTaskPerCompany(PK_AutomatedTaskPerCompany), EntryDate DATETIME2 NOT NULL, EntryType NVARCHAR(50), CompanyName NVARCHAR(200), TaskName NVARCHAR(200), Title NVARCHAR(500), Message NVARCHAR(MAX), WinServiceName NVARCHAR(200), ComputerName NVARCHAR(200));
CREATE TABLE AutomatedTaskMaintenanceWindow (PK_AutomatedTaskMaintenanceWindow BIGINT IDENTITY(1,1) PRIMARY KEY, StartingDateTime DATETIME2 NOT NULL, EndingDateTime DATETIME2 NOT NULL);

INSERT INTO AutomatedTaskScheduleType (PK_AutomatedTaskScheduleType, Name, ClassName, AssemblyName) VALUES
 (1, 'Daily', 'AutomatedTasks.ScheduleDaily', 'SOLNEVAN.ContextManager.Services.BusinessEntities'),
 (2, 'Weekly', 'AutomatedTasks.ScheduleWeekly', 'SOLNEVAN.ContextManager.Services.BusinessEntities'),
 (3, 'Monthly', 'AutomatedTasks.ScheduleMonthly', 'SOLNEVAN.ContextManager.Services.BusinessEntities'),
 (4, 'Interval', 'AutomatedTasks.ScheduleInterval', 'SOLNEVAN.ContextManager.Services.BusinessEntities');
