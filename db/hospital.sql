CREATE DATABASE IF NOT EXISTS hospital;
CREATE USER IF NOT EXISTS 'kiosk'@'localhost' IDENTIFIED BY 'kiosk';
CREATE USER IF NOT EXISTS 'kiosk'@'%' IDENTIFIED BY 'kiosk';
GRANT ALL ON hospital.* TO 'kiosk'@'localhost', 'kiosk'@'%';
USE hospital;
DROP TABLE IF EXISTS Hospital;
CREATE TABLE Hospital (
    HospitalName VARCHAR(200) NOT NULL,
    HospitalAddress1 VARCHAR(200) NULL,
    HospitalAddress2 VARCHAR(200) NULL,
    HospitalAddress3 VARCHAR(200) NULL,
    HospitalAddress4 VARCHAR(200) NULL,
    HospitalPhone VARCHAR(50) NULL,
    HospitalEmail VARCHAR(100) NULL
);
INSERT INTO Hospital VALUES ('City Hospital', '12 Park Road', 'Anna Nagar', 'Chennai', '600040', '044-2626 1000', 'care@cityhospital.example');
