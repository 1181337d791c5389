-- MariaDB stands in for the SQL Server of the purchase module: the purchase database and the
-- report database (the export procedures), made anew, and the site's login.
DROP DATABASE IF EXISTS HighrisePurchase;
DROP DATABASE IF EXISTS HighriseReports;
CREATE DATABASE HighrisePurchase CHARACTER SET utf8mb4;
CREATE DATABASE HighriseReports CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'highrise'@'localhost' IDENTIFIED BY 'highrise';
CREATE USER IF NOT EXISTS 'highrise'@'127.0.0.1' IDENTIFIED BY 'highrise';
GRANT ALL PRIVILEGES ON HighrisePurchase.* TO 'highrise'@'localhost', 'highrise'@'127.0.0.1';
GRANT ALL PRIVILEGES ON HighriseReports.* TO 'highrise'@'localhost', 'highrise'@'127.0.0.1';
