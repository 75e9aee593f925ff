-- The terminal database: the tables, views and stored procedures that the data layer (006) and the
-- web parts (002, 023, 025) name, in SQLite's dialect for the SQL Server stand-in
-- (stubs/SqlServer), which creates a new database file from this script. A stored procedure is a
-- row of StoredProcedures: its parameters in call order and its body, run with the call's values.

CREATE TABLE StoredProcedures (Name nvarchar(128) PRIMARY KEY COLLATE NOCASE, Parameters nvarchar(1000), Body ntext);

CREATE TABLE System (CompID uniqueidentifier PRIMARY KEY, Version int NOT NULL DEFAULT 0);
CREATE TABLE tblComponentUpdater (ComponentUpdaterID uniqueidentifier PRIMARY KEY, ComponentUpdaterVersion int NOT NULL DEFAULT 0, ComponentUpdaterModifyDate datetime);

CREATE TABLE TD_User (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  WebID uniqueidentifier NOT NULL DEFAULT (lower(hex(randomblob(4)) || '-' || hex(randomblob(2)) || '-4' || substr(hex(randomblob(2)), 2) || '-a' || substr(hex(randomblob(2)), 2) || '-' || hex(randomblob(6)))),
  SetupID uniqueidentifier, NumberUser nvarchar(100) COLLATE NOCASE NOT NULL DEFAULT '', Password nvarchar(200) NOT NULL DEFAULT '',
  Enabled bit NOT NULL DEFAULT 1, IsTemplate bit NOT NULL DEFAULT 0,
  Title nvarchar(50) DEFAULT '', Name nvarchar(100) DEFAULT '', FirstName nvarchar(100) DEFAULT '', Company nvarchar(100) DEFAULT '',
  Phone nvarchar(50) DEFAULT '', Email nvarchar(200) DEFAULT '', StartAtDate datetime, CreatedByUser nvarchar(100) DEFAULT '', EndAtDate datetime,
  MaxSessionTime int DEFAULT -1, DayStartHour int DEFAULT 0, DayStartMinute int DEFAULT 0, DayEndHour int DEFAULT 23, DayEndMinute int DEFAULT 59,
  NoWeekEnd bit DEFAULT 0, LogonCounter int DEFAULT 0, MaxLogonCount int DEFAULT -1, UsePoolUser bit DEFAULT 0,
  NeedToken bit DEFAULT 0, LastToken nvarchar(200) NOT NULL DEFAULT '', TokenSystem nvarchar(200) DEFAULT '', DateToken datetime NOT NULL DEFAULT (datetime('now', 'localtime')),
  Flag int DEFAULT 0, BESID int DEFAULT 0, Language int DEFAULT 0,
  UserDef01Integer int DEFAULT 0, UserDef02Integer int DEFAULT 0, UserDef03Integer int DEFAULT 0, UserDef04Integer int DEFAULT 0,
  UserDef01String nvarchar(255) DEFAULT '', UserDef02String nvarchar(255) DEFAULT '', UserDef03String nvarchar(255) DEFAULT '', UserDef04String nvarchar(255) DEFAULT '',
  TemplateID int DEFAULT 0, UseDirectAuthTemplate nvarchar(255) DEFAULT '', UserIsLockedValue int DEFAULT 0, UserLockDate datetime,
  HtmlStarterPage nvarchar(255) DEFAULT '', LastLogon datetime, LastClientVersion nvarchar(50) DEFAULT '', LastLogonIP nvarchar(50) DEFAULT '',
  ClientTemplateFolder nvarchar(255) DEFAULT '', ClientOutputName nvarchar(255) DEFAULT '', OrginLastLogonUser nvarchar(255) DEFAULT '', OrginLastLogonDomain nvarchar(255) DEFAULT '',
  ScriptStarterPage nvarchar(255) DEFAULT '', MsgBoxTemplate nvarchar(255) DEFAULT '', ClientScriptTemplate nvarchar(255) DEFAULT '',
  ClientUpdateFlags int DEFAULT 0, MsgBoxTemplateCounter int DEFAULT 0, ClientOptions int DEFAULT 0, ClientFlags int DEFAULT 0,
  AlternateLocalDetectUrl nvarchar(255) DEFAULT '', AlternateLocalTestResult int DEFAULT 0, ClientPlugIns nvarchar(1000) DEFAULT '');
CREATE VIEW TV_User AS SELECT * FROM TD_User;
CREATE VIEW TS_User AS SELECT * FROM TD_User;
CREATE VIEW vs_User AS SELECT * FROM TD_User;
CREATE VIEW TerminalUser AS SELECT * FROM TD_User;
CREATE VIEW TerminalUsers AS SELECT *, NumberUser AS UserNumber FROM TD_User;
CREATE TRIGGER TS_User_Delete INSTEAD OF DELETE ON TS_User BEGIN DELETE FROM TD_User WHERE ID = old.ID; END;

CREATE TABLE TerminalUserProperty (ID INTEGER PRIMARY KEY AUTOINCREMENT, PropID uniqueidentifier, UserID int NOT NULL,
  PropertyName nvarchar(255) COLLATE NOCASE NOT NULL DEFAULT '', PropertyType nvarchar(255) DEFAULT '', PropertyValue ntext DEFAULT '');

CREATE TABLE TerminalServer (
  ID INTEGER PRIMARY KEY AUTOINCREMENT, IPAddress nvarchar(255) COLLATE NOCASE NOT NULL DEFAULT '', IPWebAddress nvarchar(255) DEFAULT '', Port int DEFAULT 3389,
  DescriptionShort nvarchar(255) COLLATE NOCASE DEFAULT '', Description nvarchar(1000) DEFAULT '', IconName nvarchar(255) DEFAULT '', IconImage image,
  Enabled bit DEFAULT 1, AccessKey uniqueidentifier,
  TrackingKey uniqueidentifier DEFAULT (lower(hex(randomblob(4)) || '-' || hex(randomblob(2)) || '-4' || substr(hex(randomblob(2)), 2) || '-a' || substr(hex(randomblob(2)), 2) || '-' || hex(randomblob(6)))), PoolLogOffTimeOutMin int DEFAULT 0, Flags int DEFAULT 0,
  Created datetime, LastUpdate datetime, CreatedByUser nvarchar(100) DEFAULT '', LastUpdateByUser nvarchar(100) DEFAULT '');

CREATE TABLE tblTerminalSessions (ID INTEGER PRIMARY KEY AUTOINCREMENT, SessionStart datetime, SessionServer int, SessionUser int,
  SessionLogonUser nvarchar(255) COLLATE NOCASE DEFAULT '', SessionState int DEFAULT 0, SessionClientIP nvarchar(50) DEFAULT '', SessionAccess int DEFAULT 0);

CREATE TABLE EventLog_V3_6_1 (EventLogID INTEGER PRIMARY KEY AUTOINCREMENT, EventLogDate datetime, EventUserID int DEFAULT 0,
  EventLogMessage ntext DEFAULT '', ServerID int DEFAULT 0, SoftwareID int DEFAULT 0, SaaSServer nvarchar(255) DEFAULT '',
  EventLogType int DEFAULT 0, EventID int DEFAULT 0, EventData ntext DEFAULT '');

CREATE TABLE TerminalAllowServerUser (
  ID INTEGER PRIMARY KEY AUTOINCREMENT, UID uniqueidentifier, UserID int, ServerID int, Enabled bit DEFAULT 1, UseUserPool bit DEFAULT 0,
  LogonUserName nvarchar(255) COLLATE NOCASE DEFAULT '', LogonDomainName nvarchar(255) DEFAULT '', LogonPasswort nvarchar(255) DEFAULT '',
  TSGServer int DEFAULT 0, TSGServerUser int DEFAULT 0, TSGActiveProfile int DEFAULT 0, NoOptions bit DEFAULT 0,
  AllowDriveMap bit DEFAULT 0, AllowDevicesMap bit DEFAULT 0, AllowPrinterMap bit DEFAULT 0, AllowSmartCardsMap bit DEFAULT 0,
  AllowPortsMap bit DEFAULT 0, AllowPOSDevicesMap bit DEFAULT 0, AllowClipBoardMap bit DEFAULT 0, CollorDepth int DEFAULT 0,
  PerformanceFlags int DEFAULT 0, AudioMap int DEFAULT 0, DesktopSizeMode int DEFAULT 0, ScreenMode int DEFAULT 0, ToConsole bit DEFAULT 0,
  TransParentMode int DEFAULT 0, TransParentModeColor int DEFAULT 0, UseAppMode bit DEFAULT 0, AppPrefix nvarchar(255) DEFAULT '',
  AppProgGroup nvarchar(255) DEFAULT '', AppAddProgGroup bit DEFAULT 0, AppAddDesktop bit DEFAULT 0, AppDoNotRemoveLinks bit DEFAULT 0,
  AllowMultiScreen bit DEFAULT 0, RemoteAppHostAppDir nvarchar(255) DEFAULT '', DataID int DEFAULT 0, DataStr nvarchar(255) DEFAULT '',
  ExternalUserID nvarchar(255) DEFAULT '', LastLogonUser nvarchar(255) DEFAULT '', TermFlags int DEFAULT 0,
  AppCreatePath2 nvarchar(255) DEFAULT '', AppCreatePath1 nvarchar(255) DEFAULT '', AppFlags int DEFAULT 0, DescriptSource nvarchar(255) DEFAULT '',
  DescriptShort nvarchar(255) DEFAULT '', Description nvarchar(1000) DEFAULT '', PlugInClass nvarchar(255) DEFAULT '', TemplateFlag int DEFAULT 0,
  TmeplateName nvarchar(255) DEFAULT '', TemplateUseID int DEFAULT 0, HtmlStarterTemplate nvarchar(255) DEFAULT '', BaseColor nvarchar(50) DEFAULT '',
  OrderNr int DEFAULT 0, AllowedDrives nvarchar(255) DEFAULT '', AllowedPrinters nvarchar(255) DEFAULT '', MessageBoxTemplate nvarchar(255) DEFAULT '',
  ClientScriptTemplate nvarchar(255) DEFAULT '', LoginParameter int DEFAULT 0);
CREATE VIEW TerminalAllowServerUserComplete AS
  SELECT a.*, u.NumberUser AS UserNumber, s.DescriptionShort AS Servernumber, u.NumberUser || '@' || s.DescriptionShort AS AccessString
  FROM TerminalAllowServerUser a JOIN TD_User u ON u.ID = a.UserID JOIN TerminalServer s ON s.ID = a.ServerID;

CREATE TABLE d_AppsTerminalServer (ID INTEGER PRIMARY KEY AUTOINCREMENT, ServerID int DEFAULT -1, AppName nvarchar(255) DEFAULT '',
  AppNameDescription nvarchar(1000) DEFAULT '', AppIconName nvarchar(255) DEFAULT '', AppIconFile nvarchar(255) DEFAULT '', AppHelpFile nvarchar(255) DEFAULT '',
  ShowHelpOnStart bit DEFAULT 0, AppExecutePath nvarchar(255) DEFAULT '', AppWorkingDir nvarchar(255) DEFAULT '', AppCmdArgs nvarchar(1000) DEFAULT '',
  AppFlags int DEFAULT 0, AppIcon image, AppImage image);
CREATE TABLE TerminalserverUserApps (iD INTEGER PRIMARY KEY AUTOINCREMENT, UserID int DEFAULT 0, AppID int, AccessListID int DEFAULT 0,
  AllowServerUser int DEFAULT 0, AccessList int DEFAULT 0, AccessAppFlags int DEFAULT 0, AppCmdArgs nvarchar(1000) DEFAULT '', OrderNr int DEFAULT 0);

CREATE TABLE TerminalUserPool (inTerminalUserPoolID INTEGER PRIMARY KEY AUTOINCREMENT, inTerminalServerID int, strLogonUser nvarchar(255) DEFAULT '',
  strLogonDomain nvarchar(255) DEFAULT '', strLogonPWD nvarchar(255) DEFAULT '', inTerminalUserPoolCounter int DEFAULT 0,
  dtmLastUse datetime DEFAULT (datetime('now', 'localtime')), inFlags int DEFAULT 0, inUsedByUser int DEFAULT 0, strSessionID uniqueidentifier);

CREATE TABLE TS_SCRIPT (ID INTEGER PRIMARY KEY AUTOINCREMENT, SCRIPT_NAME nvarchar(255) DEFAULT '', SCRIPT_DESCRIPTION nvarchar(1000) DEFAULT '',
  SCRIPT_TYPE int DEFAULT 0, SCRIPT_EVENT_TYPE int DEFAULT 0, SCRIPT_PARENT_ID int DEFAULT 0, SCRIPT_EVENT_ENABLE bit DEFAULT 0,
  SCRIPT_TEXT ntext DEFAULT '', SCRIPT_LANGUAGE nvarchar(50) DEFAULT '', SCRIPT_FLAG int DEFAULT 0);
CREATE TABLE TS_SERVER_SCRIPTS (SERVER_ID int, SCRIPT_ID int, PRIMARY KEY (SERVER_ID, SCRIPT_ID));
CREATE TABLE US_ACCOUNT_SCRIPTS (USER_ID int, SCRIPT_ID int, PRIMARY KEY (USER_ID, SCRIPT_ID));
CREATE TABLE AGTERM_SCRIPTEVENTS (ID INTEGER PRIMARY KEY AUTOINCREMENT, CreatedDate datetime, ExecuteDate datetime, State int DEFAULT 0,
  TServerID int DEFAULT 0, ScriptID int DEFAULT 0, DataObjectType int DEFAULT 0, DataObjectID int DEFAULT 0, DataObjectType1 int DEFAULT 0,
  DataObjectID1 int DEFAULT 0, Result ntext DEFAULT '');

CREATE TABLE ttec_rc_isis_terminal (ObjectID uniqueidentifier, SubID uniqueidentifier, Data image, PRIMARY KEY (ObjectID, SubID));

CREATE TABLE TerminalTSGServer (ID INTEGER PRIMARY KEY AUTOINCREMENT, TSGServerName nvarchar(255) COLLATE NOCASE DEFAULT '',
  TSGAddress nvarchar(255) COLLATE NOCASE DEFAULT '', TSGDescription nvarchar(1000) DEFAULT '', TSGType int DEFAULT 0, TSGCertFile nvarchar(255) DEFAULT '', Enabled bit DEFAULT 1);
CREATE TABLE TerminalTSGUser (ID INTEGER PRIMARY KEY AUTOINCREMENT, TSGServer int, UserID int DEFAULT 0, TSGUser nvarchar(255) DEFAULT '',
  TSGPassword nvarchar(255) DEFAULT '', Enabled bit DEFAULT 1, IsPoolUser bit DEFAULT 0);


-- Stored procedures (name, parameters in call order, body)
INSERT INTO StoredProcedures VALUES ('spTerminalServerGetByName', '@Name',
  'SELECT * FROM TerminalServer WHERE DescriptionShort = @Name OR IPAddress = @Name');
INSERT INTO StoredProcedures VALUES ('spGetUserServerLogon2', '@userID, @WTS_ID_String',
  'SELECT a.ID AS AllowServerUserID, a.UserID AS TerminalUserID, s.ID AS ServerID, s.IPAddress, s.IPWebAddress, s.Port, s.DescriptionShort, s.Description, s.IconName,
     a.LogonUserName AS NTUser, a.LogonDomainName AS NTDomain, a.LogonPasswort AS NTPassword, CAST(a.UseUserPool AS int) AS UsePool, 0 AS UseOwnPool, a.LoginParameter,
     a.TSGServer, a.TSGServerUser, a.TSGActiveProfile, a.NoOptions, a.AllowDriveMap, a.AllowDevicesMap, a.AllowPrinterMap, a.AllowSmartCardsMap,
     a.AllowPortsMap, a.AllowPOSDevicesMap, a.AllowClipBoardMap, a.CollorDepth, a.PerformanceFlags, a.AudioMap, a.DesktopSizeMode, a.ScreenMode,
     a.ToConsole, a.TransParentMode, a.TransParentModeColor, a.UseAppMode, a.AppPrefix, a.AppProgGroup, a.AppAddProgGroup, a.AppAddDesktop,
     a.AppDoNotRemoveLinks, a.AllowMultiScreen, a.RemoteAppHostAppDir, a.TermFlags, a.AppFlags, a.OrderNr, a.AllowedDrives, a.AllowedPrinters,
     a.ID AS resID, 0 AS resType, s.DescriptionShort AS resName, s.Description AS resDescription, s.IconImage AS resIcon, a.PlugInClass
   FROM TerminalAllowServerUser a JOIN TerminalServer s ON s.ID = a.ServerID
   WHERE a.UserID = @userID AND a.Enabled = 1 AND s.Enabled = 1 AND (IFNULL(@WTS_ID_String, '''') = '''' OR a.DataStr = @WTS_ID_String)
   ORDER BY a.OrderNr');
INSERT INTO StoredProcedures VALUES ('spGetUserServerApps2', '@userID',
  'SELECT p.ID AS ApplicationID, p.AppName AS ApplicationName, p.AppNameDescription AS ApplicationDescription, p.AppIconFile AS ApplicationIcon,
     p.AppExecutePath AS ApplicationPath, p.AppWorkingDir AS ApplicationWorkingDir, IFNULL(NULLIF(ua.AppCmdArgs, ''''), p.AppCmdArgs) AS ApplicationArguments,
     p.AppFlags, ua.AccessAppFlags, ua.OrderNr, a.ID AS AllowServerUserID, a.ServerID
   FROM TerminalserverUserApps ua JOIN d_AppsTerminalServer p ON p.ID = ua.AppID JOIN TerminalAllowServerUser a ON a.ID = ua.AccessListID
   WHERE a.UserID = @userID AND a.Enabled = 1 ORDER BY ua.OrderNr');
INSERT INTO StoredProcedures VALUES ('spGetUserFilteredServerApps2', '@userID, @UserData',
  'SELECT p.ID AS ApplicationID, p.AppName AS ApplicationName, p.AppNameDescription AS ApplicationDescription, p.AppIconFile AS ApplicationIcon,
     p.AppExecutePath AS ApplicationPath, p.AppWorkingDir AS ApplicationWorkingDir, IFNULL(NULLIF(ua.AppCmdArgs, ''''), p.AppCmdArgs) AS ApplicationArguments,
     p.AppFlags, ua.AccessAppFlags, ua.OrderNr, a.ID AS AllowServerUserID, a.ServerID
   FROM TerminalserverUserApps ua JOIN d_AppsTerminalServer p ON p.ID = ua.AppID JOIN TerminalAllowServerUser a ON a.ID = ua.AccessListID
   WHERE a.UserID = @userID AND a.Enabled = 1 AND a.DataStr = @UserData ORDER BY ua.OrderNr');

INSERT INTO StoredProcedures VALUES ('torbelio_CreateTerminalUserApps', '@iD', 'SELECT * FROM TerminalserverUserApps WHERE iD = @iD');
INSERT INTO StoredProcedures VALUES ('torbelio_LoadTerminalUserAppsByUserAndApp', '@UserID, @AppID', 'SELECT * FROM TerminalserverUserApps WHERE UserID = @UserID AND AppID = @AppID');
INSERT INTO StoredProcedures VALUES ('torbelio_LoadTerminalUserAppsByAccessListAndApp', '@AccessListID, @AppID', 'SELECT * FROM TerminalserverUserApps WHERE AccessListID = @AccessListID AND AppID = @AppID');
INSERT INTO StoredProcedures VALUES ('torbelio_DeleteTerminalUserApps', '@iD', 'DELETE FROM TerminalserverUserApps WHERE iD = @iD');
INSERT INTO StoredProcedures VALUES ('torbelio_SelectTerminalUserAppsByUserAndAccessListID', '@UserID, @AccessListID',
  'SELECT * FROM TerminalserverUserApps WHERE UserID = @UserID AND AccessListID = @AccessListID ORDER BY OrderNr');
INSERT INTO StoredProcedures VALUES ('torbelio_SelectTerminalUserAppsByUserAndAccessListIDWithAppData', '@UserID, @AccessListID',
  'SELECT ua.iD AS UserAppsID, ua.UserID, ua.AppID, ua.AccessListID, ua.AccessAppFlags, ua.AppCmdArgs, ua.OrderNr, p.ID, p.ServerID, p.AppName, p.AppNameDescription,
     p.AppIconName, p.AppIconFile, p.AppHelpFile, p.ShowHelpOnStart, p.AppExecutePath, p.AppWorkingDir, p.AppFlags
   FROM TerminalserverUserApps ua JOIN d_AppsTerminalServer p ON p.ID = ua.AppID WHERE ua.UserID = @UserID AND ua.AccessListID = @AccessListID ORDER BY ua.OrderNr');
INSERT INTO StoredProcedures VALUES ('torbelio_InsertTerminalUserApps', '@UserID, @AppID, @AccessListID, @AccessAppFlags, @AppCmdArgs, @OrderNr',
  'INSERT INTO TerminalserverUserApps (UserID, AppID, AccessListID, AllowServerUser, AccessList, AccessAppFlags, AppCmdArgs, OrderNr)
   VALUES (@UserID, @AppID, @AccessListID, @AccessListID, @AccessListID, @AccessAppFlags, @AppCmdArgs, @OrderNr); SELECT SCOPE_IDENTITY() AS iD');
INSERT INTO StoredProcedures VALUES ('torbelio_UpdateTerminalUserApps', '@iD, @UserID, @AppID, @AccessListID, @AccessAppFlags, @AppCmdArgs, @OrderNr',
  'UPDATE TerminalserverUserApps SET UserID = @UserID, AppID = @AppID, AccessListID = @AccessListID, AllowServerUser = @AccessListID, AccessList = @AccessListID,
     AccessAppFlags = @AccessAppFlags, AppCmdArgs = @AppCmdArgs, OrderNr = @OrderNr WHERE iD = @iD; SELECT @iD AS iD');

INSERT INTO StoredProcedures VALUES ('TerminalUserPool_GetByID', '@ID', 'SELECT * FROM TerminalUserPool WHERE inTerminalUserPoolID = @ID');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_Delete', '@ID', 'DELETE FROM TerminalUserPool WHERE inTerminalUserPoolID = @ID');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_GetList', '', 'SELECT * FROM TerminalUserPool ORDER BY inTerminalServerID, strLogonUser');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_GetListByServer', '@SrvID', 'SELECT * FROM TerminalUserPool WHERE inTerminalServerID = @SrvID ORDER BY strLogonUser');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_UsedUnlockedBySessionID', '@strSessionID',
  'UPDATE TerminalUserPool SET inUsedByUser = 0, strSessionID = NULL WHERE strSessionID = @strSessionID');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_UpdateUseBySessionID', '@strSessionID',
  'UPDATE TerminalUserPool SET dtmLastUse = GETDATE() WHERE strSessionID = @strSessionID');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_UsedUnlockedByUser', '@ID',
  'UPDATE TerminalUserPool SET inUsedByUser = 0, strSessionID = NULL WHERE inTerminalUserPoolID = @ID');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_CheckServerLocked', '@SrvID, @PooltimeOut',
  'UPDATE TerminalUserPool SET inUsedByUser = 0, strSessionID = NULL WHERE inTerminalServerID = @SrvID AND inUsedByUser <> 0
     AND dtmLastUse < datetime(''now'', ''localtime'', ''-'' || @PooltimeOut || '' minutes'')');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_UsedUnlockedServer', '@SrvID',
  'UPDATE TerminalUserPool SET inUsedByUser = 0, strSessionID = NULL WHERE inTerminalServerID = @SrvID');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_GetUnUsedListByServerLocked', '@SrvID, @PooltimeOut',
  'SELECT * FROM TerminalUserPool WHERE inTerminalServerID = @SrvID AND (inUsedByUser = 0
     OR dtmLastUse < datetime(''now'', ''localtime'', ''-'' || @PooltimeOut || '' minutes'')) ORDER BY inTerminalUserPoolCounter');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_GetListUsedByServerUserIDSessionID', '@SrvID, @UserID, @strSessionID',
  'SELECT * FROM TerminalUserPool WHERE inTerminalServerID = @SrvID AND inUsedByUser = @UserID AND strSessionID = @strSessionID');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_GetUnUsedListByServer', '@SrvID',
  'SELECT * FROM TerminalUserPool WHERE inTerminalServerID = @SrvID AND inUsedByUser = 0 ORDER BY inTerminalUserPoolCounter');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_Insert', '@SrvID, @LogonUser, @LogonDomain, @LogonPwd, @Counter, @LastUse, @Flags, @UsedByUser, @strSessionID',
  'INSERT INTO TerminalUserPool (inTerminalServerID, strLogonUser, strLogonDomain, strLogonPWD, inTerminalUserPoolCounter, dtmLastUse, inFlags, inUsedByUser, strSessionID)
   VALUES (@SrvID, @LogonUser, @LogonDomain, @LogonPwd, @Counter, @LastUse, @Flags, @UsedByUser, @strSessionID);
   SELECT * FROM TerminalUserPool WHERE inTerminalUserPoolID = SCOPE_IDENTITY()');
INSERT INTO StoredProcedures VALUES ('TerminalUserPool_Update', '@ID, @SrvID, @LogonUser, @LogonDomain, @LogonPwd, @Counter, @LastUse, @Flags, @UsedByUser, @strSessionID',
  'UPDATE TerminalUserPool SET inTerminalServerID = @SrvID, strLogonUser = @LogonUser, strLogonDomain = @LogonDomain, strLogonPWD = @LogonPwd,
     inTerminalUserPoolCounter = @Counter, dtmLastUse = @LastUse, inFlags = @Flags, inUsedByUser = @UsedByUser, strSessionID = @strSessionID
   WHERE inTerminalUserPoolID = @ID; SELECT * FROM TerminalUserPool WHERE inTerminalUserPoolID = @ID');

INSERT INTO StoredProcedures VALUES ('Terminal_TSGServer_GetByID', '@ID', 'SELECT * FROM TerminalTSGServer WHERE ID = @ID');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGServer_Delete', '@ID', 'DELETE FROM TerminalTSGServer WHERE ID = @ID');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGServer_GetByAddress', '@TSGAddress', 'SELECT * FROM TerminalTSGServer WHERE TSGAddress = @TSGAddress');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGServer_GetByName', '@TSGServerName', 'SELECT * FROM TerminalTSGServer WHERE TSGServerName = @TSGServerName');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGServer_GetList', '', 'SELECT * FROM TerminalTSGServer ORDER BY TSGServerName');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGServer_GetListEnable', '', 'SELECT * FROM TerminalTSGServer WHERE Enabled = 1 ORDER BY TSGServerName');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGServer_Insert', '@TSGServerName, @TSGAddress, @TSGDescription, @TSGCertFile, @Enabled, @TSGType',
  'INSERT INTO TerminalTSGServer (TSGServerName, TSGAddress, TSGDescription, TSGCertFile, Enabled, TSGType)
   VALUES (@TSGServerName, @TSGAddress, @TSGDescription, @TSGCertFile, @Enabled, @TSGType); SELECT SCOPE_IDENTITY() AS ID');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGServer_Update', '@ID, @TSGServerName, @TSGAddress, @TSGDescription, @TSGCertFile, @Enabled, @TSGType',
  'UPDATE TerminalTSGServer SET TSGServerName = @TSGServerName, TSGAddress = @TSGAddress, TSGDescription = @TSGDescription, TSGCertFile = @TSGCertFile,
     Enabled = @Enabled, TSGType = @TSGType WHERE ID = @ID; SELECT @ID AS ID');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGUser_GetByID', '@ID', 'SELECT * FROM TerminalTSGUser WHERE ID = @ID');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGUser_Delete', '@ID', 'DELETE FROM TerminalTSGUser WHERE ID = @ID');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGUser_GetList', '', 'SELECT * FROM TerminalTSGUser ORDER BY TSGUser');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGUser_GetListByServerID', '@TSGServer', 'SELECT * FROM TerminalTSGUser WHERE TSGServer = @TSGServer ORDER BY TSGUser');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGUser_Insert', '@TSGServer, @UserID, @TSGUser, @TSGPassword, @Enabled, @IsPoolUser',
  'INSERT INTO TerminalTSGUser (TSGServer, UserID, TSGUser, TSGPassword, Enabled, IsPoolUser)
   VALUES (@TSGServer, @UserID, @TSGUser, @TSGPassword, @Enabled, @IsPoolUser); SELECT SCOPE_IDENTITY() AS ID');
INSERT INTO StoredProcedures VALUES ('Terminal_TSGUser_Update', '@ID, @TSGServer, @UserID, @TSGUser, @TSGPassword, @Enabled, @IsPoolUser',
  'UPDATE TerminalTSGUser SET TSGServer = @TSGServer, UserID = @UserID, TSGUser = @TSGUser, TSGPassword = @TSGPassword, Enabled = @Enabled,
     IsPoolUser = @IsPoolUser WHERE ID = @ID; SELECT @ID AS ID');
