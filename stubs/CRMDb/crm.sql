-- The CRM databases the add-ins of 002_addinCRM search, for tries and tests (MariaDB, sql_mode ANSI_QUOTES).
-- Maximizer's MaxODBC tables (database maximizer) and NAV's tables with shared names (database nav).
CREATE DATABASE IF NOT EXISTS maximizer;
CREATE DATABASE IF NOT EXISTS nav;
CREATE USER IF NOT EXISTS 'crm'@'localhost' IDENTIFIED BY 'crmpass';
GRANT SELECT ON maximizer.* TO 'crm'@'localhost';
GRANT SELECT ON nav.* TO 'crm'@'localhost';

USE maximizer;
DROP TABLE IF EXISTS Client;
CREATE TABLE Client (
  Data_Machine_Id INT, Sequence_Number INT, Client_Id VARCHAR(30), Record_Type VARCHAR(4),
  "Mr/Ms" VARCHAR(20), First_Name VARCHAR(40), Initial VARCHAR(4), Name VARCHAR(80), Firm VARCHAR(80),
  Title VARCHAR(40), Department VARCHAR(40), Division VARCHAR(40),
  Phone_1 VARCHAR(30), Phone_2 VARCHAR(30), Phone_3 VARCHAR(30), Phone_4 VARCHAR(30),
  Phone_1_Desc VARCHAR(20), Phone_2_Desc VARCHAR(20), Phone_3_Desc VARCHAR(20), Phone_4_Desc VARCHAR(20),
  Reverse_Phone_1 VARCHAR(30), Reverse_Phone_2 VARCHAR(30), Reverse_Phone_3 VARCHAR(30), Reverse_Phone_4 VARCHAR(30),
  Address_Line_1 VARCHAR(80), Address_Line_2 VARCHAR(80), City VARCHAR(40), State_Province VARCHAR(40), Country VARCHAR(40), Zip_Code VARCHAR(12));
INSERT INTO Client VALUES
 (1, 10, 'ACME', '1', '', '', '', 'Acme Tools Ltd', '', '', '', '', '01614960000', '01614960001', '', '', 'Business', 'Fax', 'Other', 'Other2',
  '00006941610', '10006941610', '', '', '1 Mill Lane', '', 'Manchester', 'Lancashire', 'UK', 'M1 1AA'),
 (1, 11, 'ACME', '31', 'Ms', 'Jane', 'K', 'Doe', 'Acme Tools Ltd', 'Buyer', 'Purchasing', 'North', '01614960123', '07700900123', '', '', 'Business', 'Mobile', 'Other', 'Other2',
  '32106941610', '32100900770', '', '', '1 Mill Lane', '', 'Manchester', 'Lancashire', 'UK', 'M1 1AA'),
 (1, 12, 'SMITHJ', '2', 'Mr', 'John', '', 'Smith', '', '', '', '', '01134960555', '', '', '', 'Home', 'Mobile', 'Other', 'Other2',
  '55506943110', '', '', '', '5 High Street', '', 'Leeds', 'Yorkshire', 'UK', 'LS1 1AA');

USE nav;
DROP TABLE IF EXISTS Contact, Customer, Vendor, Employee, Salesperson_Purchaser, "Bank Account";
CREATE TABLE Contact (No_ VARCHAR(20), Name VARCHAR(50), City VARCHAR(30), "Phone No_" VARCHAR(30), "E-Mail" VARCHAR(80), "Company Name" VARCHAR(50), "Mobile Phone No_" VARCHAR(30), Picture BLOB);
CREATE TABLE Customer (No_ VARCHAR(20), Name VARCHAR(50), City VARCHAR(30), Contact VARCHAR(50), "Phone No_" VARCHAR(30), "E-Mail" VARCHAR(80), Picture BLOB);
CREATE TABLE Vendor LIKE Customer;
CREATE TABLE "Bank Account" LIKE Customer;
CREATE TABLE Employee (No_ VARCHAR(20), "First Name" VARCHAR(30), "Middle Name" VARCHAR(30), "Last Name" VARCHAR(30), City VARCHAR(30), "Phone No_" VARCHAR(30), "Mobile Phone No_" VARCHAR(30), "E-Mail" VARCHAR(80), Picture BLOB);
CREATE TABLE Salesperson_Purchaser (Code VARCHAR(10), Name VARCHAR(50), "E-Mail" VARCHAR(80), "Phone No_" VARCHAR(30), "E-Mail 2" VARCHAR(80));
INSERT INTO Contact VALUES ('CT000010', 'Robert Townsend', 'London', '+44 20 7946 0101', 'robert@cronus.example', 'Cronus Cardoxy', '07700 900101', NULL);
INSERT INTO Customer VALUES ('10000', 'The Cannon Group PLC', 'Birmingham', 'Mr. Andy Teal', '0121 496 0200', 'andy@cannon.example', NULL);
INSERT INTO Vendor VALUES ('20000', 'First Up Consultants', 'Leeds', 'Ms. Kim Akers', '0113 496 0300', 'kim@firstup.example', NULL);
INSERT INTO Employee VALUES ('AH', 'Annette', '', 'Hill', 'London', '020 7946 0400', '07700 900400', 'ah@cronus.example', NULL);
INSERT INTO Salesperson_Purchaser VALUES ('PS', 'Peter Saddow', 'ps@cronus.example', '020 7946 0500', '');
