-- The FinIntegrate database in its plainest working form, for the SQL Server stand-in (SQLite).
CREATE TABLE M_User (LoginId INTEGER PRIMARY KEY AUTOINCREMENT, UserLogin NVARCHAR(20), UserName NVARCHAR(100), UserPassword NVARCHAR(20));
CREATE TABLE M_UserGroup_Main (Fin_UserGroupCode INTEGER PRIMARY KEY, GroupName NVARCHAR(50));
CREATE TABLE M_UserGroup_Access (Fin_UserGroupCode INTEGER, GroupCode INTEGER, LoginId INTEGER);
CREATE TABLE M_GroupProfile (GroupCode INTEGER PRIMARY KEY, GroupName NVARCHAR(50));
CREATE TABLE M_SystemSetting (ADServer NVARCHAR(50), ADDomain NVARCHAR(100));

-- Procedures: a body runs with the caller's parameters; a result column named as an output
-- parameter (without @) gives that parameter its value.
CREATE TABLE StandInProcedure (Name NVARCHAR(128) PRIMARY KEY, Body TEXT);
INSERT INTO StandInProcedure VALUES ('Finproc_M_UserInsert',
    'INSERT INTO M_User (UserLogin, UserName, UserPassword) VALUES (@UserLogin, @UserName, @UserPassword);
     SELECT last_insert_rowid() AS LoginIdRtn;');
INSERT INTO StandInProcedure VALUES ('Finproc_M_UserUpdate',
    'UPDATE M_User SET UserLogin = @UserLogin, UserName = @UserName, UserPassword = @UserPassword WHERE LoginId = @LoginId;');
INSERT INTO StandInProcedure VALUES ('Finproc_M_UserDelete',
    'DELETE FROM M_User WHERE LoginId = @LoginId;');

INSERT INTO M_UserGroup_Main VALUES (1, 'System'), (2, 'Administrators'), (3, 'Accounts'), (4, 'Sales');
INSERT INTO M_GroupProfile VALUES (1, 'Head Office'), (2, 'Branch Office');
INSERT INTO M_User (LoginId, UserLogin, UserName, UserPassword) VALUES
    (1, 'sa', 'System', 'system'), (2, 'admin', 'Administrator', 'admin'),
    (3, 'jdoe', 'John Doe', ''), (4, 'asmith', 'Anna Smith', NULL);
INSERT INTO M_UserGroup_Access VALUES (2, 1, 2), (2, 2, 2), (3, 1, 3), (4, 2, 4);
INSERT INTO M_SystemSetting VALUES ('', '');
