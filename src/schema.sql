-- UsageMonitor's database: one row a computer, its usage state (2 in use, 1 paused, 0 free).
CREATE DATABASE IF NOT EXISTS usagemonitor;
CREATE TABLE IF NOT EXISTS usagemonitor.computers (
    computer VARCHAR(64) NOT NULL PRIMARY KEY,
    status INT NOT NULL DEFAULT 0
);
CREATE USER IF NOT EXISTS 'usagemonitor'@'127.0.0.1' IDENTIFIED BY 'monitor';
GRANT SELECT, UPDATE ON usagemonitor.computers TO 'usagemonitor'@'127.0.0.1';
