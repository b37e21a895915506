-- Database, user and table of WS36002SQL (one column for each field of DB.db._DATARECORD).
-- Load as the server's root: mysql < src/ws3600.sql
CREATE DATABASE IF NOT EXISTS ws3600;
CREATE USER IF NOT EXISTS 'ws3600'@'localhost' IDENTIFIED BY 'ws3600';
GRANT ALL PRIVILEGES ON ws3600.* TO 'ws3600'@'localhost';
CREATE TABLE IF NOT EXISTS ws3600.archive (
  packedTime BIGINT UNSIGNED NOT NULL PRIMARY KEY,
  recdate CHAR(12) NOT NULL,
  recdateTZ CHAR(12) NOT NULL,
  archiveInterval TINYINT UNSIGNED NOT NULL,
  windSpeed FLOAT,
  windDirection FLOAT,
  hiWindSpeed FLOAT,
  barometer FLOAT,
  sealevelpressure FLOAT,
  rain_total FLOAT,
  rain FLOAT,
  insideTemp FLOAT,
  outsideTemp FLOAT,
  insideHum FLOAT,
  outsideHum FLOAT,
  dewpoint FLOAT,
  windchill FLOAT
);
