-- Schema of the DigitalFactory database (SQL Server). The column order of DigitalFactoryDatas is
-- the one SQLDataBase.SaveDataToSQL's insert (no column list) and DataReport's ItemArray indexes use.
CREATE DATABASE DigitalFactory;
GO
USE DigitalFactory;
GO
CREATE TABLE dbo.DigitalFactoryDatas (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    dfMonitorPointID nvarchar(50) NOT NULL,
    dfMonitorPointName nvarchar(50) NULL,
    dfSensorID nvarchar(50) NOT NULL,
    dfSensorName nvarchar(50) NULL,
    dfSensorData float NULL,
    dfUnitName nvarchar(20) NULL,
    dfSensorCategory nvarchar(50) NULL,
    dfTime datetime NOT NULL
);
GO
CREATE TABLE dbo.DigitalFactorySettingsInfor (
    dfMonitorPointID nvarchar(50) NOT NULL PRIMARY KEY,
    dfMonitorPointName nvarchar(50) NULL,
    dfSettingsInfor nvarchar(max) NULL
);
GO
