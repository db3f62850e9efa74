-- The database and the user that src/Web.config connects as.
CREATE DATABASE IF NOT EXISTS raltevia CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'raltevia'@'localhost' IDENTIFIED VIA mysql_native_password USING PASSWORD('raltevia');
CREATE USER IF NOT EXISTS 'raltevia'@'127.0.0.1' IDENTIFIED VIA mysql_native_password USING PASSWORD('raltevia');
GRANT ALL ON raltevia.* TO 'raltevia'@'localhost', 'raltevia'@'127.0.0.1';
