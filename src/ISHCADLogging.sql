-- The log database ISHCADLogging: run once, in an empty database of that name.
-- T_Files, T_Users and T_Elements have a column for each public property of SQL_DWGData,
-- SQL_UserData and SQL_Element; the searches read the first two columns of T_Files and T_Users
-- by position.
CREATE TABLE T_Files (
    File_ID uniqueidentifier NOT NULL PRIMARY KEY,
    File_Name nvarchar(260),
    File_Path nvarchar(1000),
    File_Extension nvarchar(20),
    File_Size float,
    Last_Save datetime,
    Username nvarchar(100),
    Device nvarchar(100),
    IP nvarchar(1000),
    CAD_Version nvarchar(50)
);
CREATE TABLE T_Users (
    User_ID uniqueidentifier NOT NULL PRIMARY KEY,
    Username nvarchar(100),
    Device nvarchar(100),
    IP nvarchar(1000)
);
CREATE TABLE T_Elements (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    File_ID uniqueidentifier,
    Elementtype nvarchar(100),
    Layer nvarchar(255),
    Text_Style nvarchar(255),
    Attribute_Name nvarchar(255),
    Text nvarchar(4000),
    Text_Rotation float,
    Text_Height float,
    Color nvarchar(20),
    BoundsMax_X float,
    BoundsMax_Y float,
    BoundsMin_X float,
    BoundsMin_Y float,
    Layoutname nvarchar(255),
    Position_X float,
    Position_Y float,
    Position_Z float,
    Diameter float,
    Blockname nvarchar(255),
    Info nvarchar(4000),
    Handle nvarchar(20),
    Parent_Handle nvarchar(20),
    Parent_ID uniqueidentifier,
    Geom geometry
);
CREATE TABLE T_Commands (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    Command_Number int,
    USER_ID uniqueidentifier,
    File_ID uniqueidentifier,
    Command_Name nvarchar(255),
    Command_Start datetime,
    Command_End datetime,
    Command_EndStatus nvarchar(50),
    Command_Error nvarchar(4000),
    Layout_Name nvarchar(255),
    Command_Type nvarchar(50)
);
GO
-- Command_Duration is in milliseconds from Command_Start to Command_End.
CREATE VIEW Q_Command_Duration AS
SELECT T_Commands.File_ID, T_Commands.Command_Name, T_Commands.Command_Start,
    DATEDIFF(millisecond, T_Commands.Command_Start, T_Commands.Command_End) AS Command_Duration,
    T_Users.Username
FROM T_Commands LEFT JOIN T_Users ON T_Users.User_ID = T_Commands.USER_ID
GO
