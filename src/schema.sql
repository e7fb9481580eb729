-- The database that the connection strings "DB" and "DBNew" in App.config point at.
CREATE DATABASE IF NOT EXISTS backend;
CREATE USER IF NOT EXISTS 'backend'@'localhost' IDENTIFIED BY 'backend';
GRANT ALL PRIVILEGES ON backend.* TO 'backend'@'localhost';
USE backend;

CREATE TABLE IF NOT EXISTS company (
    CompCode VARCHAR(20),
    CompName VARCHAR(100),
    CompAddr VARCHAR(200),
    CompTelNo VARCHAR(30)
);

CREATE TABLE IF NOT EXISTS memmast (
    MemCode VARCHAR(20),
    MemName VARCHAR(100),
    BatchID VARCHAR(20)
);

CREATE TABLE IF NOT EXISTS memdetl (
    MemCode VARCHAR(20),
    BatchID VARCHAR(20)
);

CREATE TABLE IF NOT EXISTS menumast (
    Code VARCHAR(20),
    SCode VARCHAR(20),
    MenuName VARCHAR(100),
    MenuURL VARCHAR(200)
);
