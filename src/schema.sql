-- Database of the program: users, download log and system settings, and the user that App.config names.
CREATE DATABASE IF NOT EXISTS anquanziliaodown2028 CHARACTER SET utf8mb4;
USE anquanziliaodown2028;

CREATE TABLE IF NOT EXISTS yonghu (
    name VARCHAR(50) NOT NULL PRIMARY KEY,
    password CHAR(32) NOT NULL,
    email VARCHAR(100),
    ipdizhi VARCHAR(45),
    vip INT NOT NULL DEFAULT 0,
    startdate DATE,
    enddate DATE
);

CREATE TABLE IF NOT EXISTS downlist (
    name VARCHAR(50) NOT NULL,
    title VARCHAR(255) NOT NULL,
    downdate DATETIME NOT NULL
);

CREATE TABLE IF NOT EXISTS setxitong (
    id INT NOT NULL PRIMARY KEY,
    viponeprice DECIMAL(10, 2) NOT NULL
);
INSERT IGNORE INTO setxitong (id, viponeprice) VALUES (1, 99.00);

CREATE USER IF NOT EXISTS 'anquan_app'@'%' IDENTIFIED BY 'anquan_app_2028';
GRANT SELECT, INSERT, UPDATE, DELETE ON anquanziliaodown2028.* TO 'anquan_app'@'%';
