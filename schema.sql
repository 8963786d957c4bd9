CREATE DATABASE IF NOT EXISTS pos;
CREATE USER IF NOT EXISTS 'posweb'@'localhost' IDENTIFIED BY 'posweb';
GRANT ALL PRIVILEGES ON pos.* TO 'posweb'@'localhost';
CREATE TABLE IF NOT EXISTS pos.Materials (
    MaterialID INT NOT NULL PRIMARY KEY,
    MaterialCode VARCHAR(50),
    MaterialName VARCHAR(200)
);
