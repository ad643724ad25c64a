-- The tables and columns that the page and its classes read or write. The start creates the
-- database from this file when it is missing.
CREATE TABLE UserAccounts (UserID TEXT PRIMARY KEY, FirstName TEXT, Surname TEXT);
CREATE TABLE SecurityGroups (SecurityGroupID INTEGER PRIMARY KEY, SecurityGroupName TEXT, ADSecurityGroup BOOLEAN NOT NULL DEFAULT 0);
CREATE TABLE SecurityGroupsMembership (SecurityGroupID INTEGER, UserID TEXT);
-- A permission is for a user (SecurityGroupID 0) or for a group (UserID empty).
CREATE TABLE PrivilegedAccountACL (PrivilegedAccountACLID INTEGER PRIMARY KEY, PrivilegedAccountID INTEGER, UserID TEXT NOT NULL DEFAULT '', SecurityGroupID INTEGER NOT NULL DEFAULT 0, AccessExpiresAt DATETIME);
CREATE TABLE SecurityAdminRoles (UserID TEXT, Role TEXT);
CREATE TABLE GridSettings (UserID TEXT, GridName TEXT, ScreenResolution TEXT, PageSize INTEGER);
CREATE TABLE SystemSettings (BaseColor TEXT);
INSERT INTO SystemSettings (BaseColor) VALUES ('#2B579A');
