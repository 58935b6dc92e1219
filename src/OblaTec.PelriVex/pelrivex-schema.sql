-- The tables, columns, function and procedure the PelriVex server reads and writes, for MariaDB
-- (DatabaseType "MySQL", through ODBC). Guids are kept as their 36-character text.

CREATE TABLE tbw2Items (
  Item_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Item_Guid CHAR(36) NOT NULL UNIQUE,
  Item_BOID BIGINT NULL,
  Item_Version BIGINT NOT NULL DEFAULT 0,
  Item_MutationDate DATETIME NULL,
  Item_Mutation_Session_ID BIGINT NULL,
  Item_Mutations INT NOT NULL DEFAULT 0
);

CREATE TABLE tbw2PortalInfo (
  PortalInfo_ID BIGINT NOT NULL PRIMARY KEY,
  PortalInfo_BOVersion BIGINT NOT NULL DEFAULT 0,
  PortalInfo_CacheVersion BIGINT NOT NULL DEFAULT 0,
  PortalInfo_LastRecoveryDate DATETIME NULL,
  PortalInfo_Stream LONGBLOB NULL
);

CREATE TABLE tbw2Users (
  User_ID BIGINT NOT NULL PRIMARY KEY,
  User_Code VARCHAR(100) NOT NULL,
  User_Active TINYINT NOT NULL DEFAULT 1,
  User_AllowAutomation TINYINT NOT NULL DEFAULT 0,
  User_AllowWindowsIntegratedSecurity TINYINT NOT NULL DEFAULT 0,
  User_WindowsLogon VARCHAR(255) NOT NULL DEFAULT '',
  User_WindowsUserGuid CHAR(36) NULL,
  User_PasswordHash VARCHAR(255) NOT NULL DEFAULT '',
  User_PasswordDate DATETIME NULL,
  User_DoesPasswordNeverExpire TINYINT NULL
);

CREATE TABLE tbw2Sessions (
  Session_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Session_Guid CHAR(36) NOT NULL,
  Session_ApplicationGuid CHAR(36) NULL,
  Session_Key VARBINARY(256) NULL,
  Session_User_ID BIGINT NOT NULL,
  Session_User_Languages VARCHAR(255) NULL,
  Session_SecurityLevel TINYINT NOT NULL DEFAULT 0,
  Session_BrowserVersion INT NOT NULL DEFAULT 0,
  Session_Addresses VARCHAR(1000) NULL,
  Session_Computername VARCHAR(255) NULL,
  Session_BOVersion BIGINT NOT NULL DEFAULT 0,
  Session_CacheVersion BIGINT NOT NULL DEFAULT 0,
  Session_Start DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Session_LiveTickDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Session_End DATETIME NULL,
  Session_EndedBy_Session_Guid CHAR(36) NULL,
  Session_State LONGBLOB NULL,
  INDEX (Session_Guid)
);

CREATE TABLE tbw2ItemsLocks (
  ItemLock_Item_ID BIGINT NOT NULL,
  ItemLock_Item_BOID BIGINT NULL,
  ItemLock_Session_Guid CHAR(36) NOT NULL,
  ItemLock_SurviveSessionClose TINYINT NOT NULL DEFAULT 0,
  ItemLock_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE tbw2LicensesLeases (
  LicenseLease_Module_Number INT NOT NULL,
  LicenseLease_Session_Guid CHAR(36) NOT NULL,
  LicenseLease_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE tbw2Streams (
  Stream_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Stream_BOID BIGINT NOT NULL,
  Stream_BusinessSolution_Guid CHAR(36) NULL,
  Stream_Stream0 LONGBLOB NULL,
  Stream_Stream2 LONGBLOB NULL
);

CREATE TABLE tbw2Translations (
  Translation_ID BIGINT NOT NULL PRIMARY KEY,
  Translation_Code VARCHAR(50) NOT NULL
);

CREATE TABLE tbw2UserRegistryEntries (
  UserRegistryEntry_RegistryEntry_ID BIGINT NOT NULL,
  UserRegistryEntry_User_ID BIGINT NULL,
  UserRegistryEntry_Value TEXT NULL
);

CREATE TABLE tbw2UserPasskeys (
  UserPasskey_User_ID BIGINT NOT NULL,
  UserPasskey_ComputerName VARCHAR(255) NOT NULL,
  UserPasskey_ActiveChallenge VARCHAR(255) NULL,
  UserPasskey_ExpirationDate DATETIME NULL,
  UserPasskey_PublicKey VARBINARY(1024) NULL,
  UserPasskey_LastLoginDate DATETIME NULL
);

CREATE TABLE tbw2Mutations (
  Mutation_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Mutation_Item_ID BIGINT NOT NULL,
  Mutation_Item_BOID BIGINT NOT NULL,
  Mutation_Session_ID BIGINT NOT NULL,
  Mutation_CacheRelated TINYINT NOT NULL,
  Mutation_Type TINYINT NOT NULL
);

CREATE TABLE tbw2CacheUpdates (
  CacheUpdate_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CacheUpdate_Item_ID BIGINT NOT NULL,
  CacheUpdate_Item_BOID BIGINT NOT NULL,
  CacheUpdate_MutationType TINYINT NOT NULL
);

CREATE TABLE tbw2DBScripts (
  DBScript_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DBScript_ScriptGuid CHAR(36) NOT NULL,
  DBScript_Data LONGBLOB NULL
);

CREATE TABLE tpelriVexEvents (
  ServerEvent_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ServerEvent_Type_ID INT NOT NULL,
  ServerEvent_Item_ID BIGINT NULL,
  ServerEvent_Item_BOID BIGINT NULL,
  ServerEvent_Source_ID BIGINT NULL,
  ServerEvent_Destination_ID BIGINT NULL,
  ServerEvent_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ServerEvent_Filter_Text VARCHAR(32) NULL,
  ServerEvent_Session_ID BIGINT NULL,
  ServerEvent_Data TEXT NULL
);

CREATE TABLE tpelriVexLog (
  ServerLog_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ServerLog_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ServerLog_Text TEXT NULL,
  ServerLog_Session_ID BIGINT NULL,
  ServerLog_Type SMALLINT NOT NULL,
  ServerLog_ServerName VARCHAR(255) NULL
);

CREATE TABLE tpelriVexInfos (
  ServerInfo_ServerName VARCHAR(255) NOT NULL PRIMARY KEY,
  ServerInfo_LiveTickDate DATETIME NULL,
  ServerInfo_IsMaster TINYINT NOT NULL DEFAULT 0,
  ServerInfo_Processors INT NOT NULL DEFAULT 0,
  ServerInfo_Perf_Total_CPU DOUBLE NULL,
  ServerInfo_Perf_Total_Memory BIGINT NULL,
  ServerInfo_Perf_Pages_Memory BIGINT NULL,
  ServerInfo_Perf_Total_Disk BIGINT NULL,
  ServerInfo_Perf_WP_CPU BIGINT NULL,
  ServerInfo_Perf_WP_Memory BIGINT NULL
);

CREATE TABLE tpelriVexStates (
  ServerState_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ServerState_Data LONGBLOB NULL
);

CREATE TABLE tpelriVexStatistics (
  ServerStatistic_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ServerStatistic_Date DATETIME NOT NULL,
  ServerStatistic_ServerName VARCHAR(255) NULL,
  ServerStatistic_CounterType SMALLINT NOT NULL,
  ServerStatistic_Value DOUBLE NULL,
  ServerStatistic_Archived TINYINT NOT NULL DEFAULT 0
);

-- the server's statements ask for the current date and time as GetDate()
CREATE FUNCTION GetDate() RETURNS DATETIME NOT DETERMINISTIC RETURN NOW();

-- stores a session's state image on its session row
CREATE PROCEDURE CYRIVO_Images_Session_State(IN Image LONGBLOB, IN Guid CHAR(36))
  UPDATE tbw2Sessions SET Session_State = Image WHERE Session_Guid = Guid;
