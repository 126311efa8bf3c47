-- Context Manager schema for MySQL and MariaDB.
CREATE TABLE Application (PK_Application BIGINT AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(200));
CREATE TABLE ApplicationVersion (PK_ApplicationVersion BIGINT AUTO_INCREMENT PRIMARY KEY, FK_Application BIGINT NOT NULL REFERENCES Application(PK_Application), Version VARCHAR(50), PublishDate DATETIME(6) NOT NULL, IsCurrent TINYINT(1) NOT NULL);
CREATE TABLE ApplicationVersionFile (PK_ApplicationVersionFile BIGINT AUTO_INCREMENT PRIMARY KEY, FK_ApplicationVersion BIGINT NOT NULL REFERENCES ApplicationVersion(PK_ApplicationVersion), FileName VARCHAR(260), FileContent LONGBLOB);
CREATE TABLE ApplicationVersionReleaseNote (PK_ApplicationVersionReleaseNote BIGINT AUTO_INCREMENT PRIMARY KEY, Version VARCHAR(50), Note LONGTEXT, CreatedDate DATETIME(6) NOT NULL, LastModifiedDate DATETIME(6) NOT NULL);
CREATE TABLE Company (PK_Company BIGINT AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(200), BillingIdentifier VARCHAR(100), AesHash VARCHAR(500), MasterKey VARCHAR(500), Active TINYINT(1) NOT NULL, FK_ApplicationVersion BIGINT NULL REFERENCES ApplicationVersion(PK_ApplicationVersion));
CREATE TABLE DataServer (PK_DataServer BIGINT AUTO_INCREMENT PRIMARY KEY, FK_Company BIGINT NOT NULL REFERENCES Company(PK_Company), ConnectionInfo LONGTEXT, ReportingConnectionInfo LONGTEXT, FK_DataBaseProvider BIGINT NULL, Active TINYINT(1) NOT NULL);
CREATE TABLE ImageServer (PK_ImageServer BIGINT AUTO_INCREMENT PRIMARY KEY, FK_Company BIGINT NOT NULL REFERENCES Company(PK_Company), ConnectionInfo LONGTEXT, ReportingConnectionInfo LONGTEXT, FK_DataBaseProvider BIGINT NULL, Active TINYINT(1) NOT NULL, _Default TINYINT(1) NOT NULL);
CREATE TABLE InternetServer (PK_InternetServer BIGINT AUTO_INCREMENT PRIMARY KEY, FK_Company BIGINT NOT NULL REFERENCES Company(PK_Company), ConnectionInfo LONGTEXT, FK_DataBaseProvider BIGINT NULL);
CREATE TABLE ConfigurationService (PK_ConfigurationService BIGINT AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(200), Description VARCHAR(500), Value LONGTEXT);
CREATE TABLE BackDoor (PK_BackDoor BIGINT AUTO_INCREMENT PRIMARY KEY, UserName VARCHAR(200), Password VARCHAR(200));
CREATE TABLE AutomatedTaskCatalog (PK_AutomatedTaskCatalog BIGINT PRIMARY KEY, TaskName VARCHAR(200), ClassName VARCHAR(300), SettingClassName VARCHAR(300), AssemblyName VARCHAR(300), SettingAssemblyName VARCHAR(300), CreatedDate DATETIME(6) NOT NULL, Active TINYINT(1) NOT NULL);
CREATE TABLE AutomatedTaskScheduleType (PK_AutomatedTaskScheduleType BIGINT PRIMARY KEY, Name VARCHAR(100), ClassName VARCHAR(300), AssemblyName VARCHAR(300));
CREATE TABLE AutomatedTaskPerCompany (PK_AutomatedTaskPerCompany BIGINT AUTO_INCREMENT PRIMARY KEY, FK_Company BIGINT NOT NULL REFERENCES Company(PK_Company), FK_AutomatedTaskCatalog BIGINT NOT NULL REFERENCES AutomatedTaskCatalog(PK_AutomatedTaskCatalog), FK_AutomatedTaskScheduleType BIGINT NOT NULL REFERENCES AutomatedTaskScheduleType(PK_AutomatedTaskScheduleType), ScheduleDefinitionXml LONGTEXT, ScheduleDescription VARCHAR(500), NextRunDate DATETIME(6) NULL, IsRunning TINYINT(1) NOT NULL, Active TINYINT(1) NULL);
CREATE TABLE AutomatedTaskExecutionLog (PK_AutomatedTaskExecutionLog BIGINT AUTO_INCREMENT PRIMARY KEY, FK_AutomatedTaskPerCompany BIGINT NOT NULL REFERENCES AutomatedTaskPerCompany(PK_AutomatedTaskPerCompany), EntryDate DATETIME(6) NOT NULL, EntryType VARCHAR(50), CompanyName VARCHAR(200), TaskName VARCHAR(200), Title VARCHAR(500), Message LONGTEXT, WinServiceName VARCHAR(200), ComputerName VARCHAR(200));
CREATE TABLE AutomatedTaskMaintenanceWindow (PK_AutomatedTaskMaintenanceWindow BIGINT AUTO_INCREMENT PRIMARY KEY, StartingDateTime DATETIME(6) NOT NULL, EndingDateTime DATETIME(6) NOT NULL);

INSERT INTO AutomatedTaskScheduleType (PK_AutomatedTaskScheduleType, Name, ClassName, AssemblyName) VALUES
 (1, 'Daily', 'AutomatedTasks.ScheduleDaily', 'SOLNEVAN.ContextManager.Services.BusinessEntities'),
 (2, 'Weekly', 'AutomatedTasks.ScheduleWeekly', 'SOLNEVAN.ContextManager.Services.BusinessEntities'),
 (3, 'Monthly', 'AutomatedTasks.ScheduleMonthly', 'SOLNEVAN.ContextManager.Services.BusinessEntities'),
 (4, 'Interval', 'AutomatedTasks.ScheduleInterval', 'SOLNEVAN.ContextManager.Services.BusinessEntities');
