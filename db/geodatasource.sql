-- The city database that the library's MySQL connection type reads: the database, a read-only
-- user for the library, and the Gold edition table with a few real cities. Safe to load again.
CREATE DATABASE IF NOT EXISTS geodatasource;
CREATE USER IF NOT EXISTS 'geodatasource'@'%' IDENTIFIED BY 'geodatasource';
GRANT SELECT ON geodatasource.* TO 'geodatasource'@'%';
USE geodatasource;
DROP TABLE IF EXISTS GEODATASOURCE_CITIES_GOLD;
CREATE TABLE GEODATASOURCE_CITIES_GOLD (
  REGION INT, SUB_REGION VARCHAR(100), UFI INT, UNI INT, DSG VARCHAR(10),
  CC_FIPS VARCHAR(2), CC_ISO VARCHAR(2), FULL_NAME VARCHAR(200), FULL_NAME_ND VARCHAR(200),
  SORT_NAME VARCHAR(200), ADM1_CODE VARCHAR(10), ADM1_FULL_NAME VARCHAR(200),
  ADM1_FULL_NAME_ND VARCHAR(200), ADM2_CODE VARCHAR(10), ADM2_FULL_NAME VARCHAR(200),
  ADM2_FULL_NAME_ND VARCHAR(200), LATITUDE DOUBLE, LONGITUDE DOUBLE, DMS_LATITUDE DOUBLE,
  DMS_LONGITUDE DOUBLE, UTM VARCHAR(10), JOG VARCHAR(20)
);
INSERT INTO GEODATASOURCE_CITIES_GOLD
  (DSG, CC_FIPS, CC_ISO, FULL_NAME, FULL_NAME_ND, SORT_NAME, ADM1_FULL_NAME, ADM1_FULL_NAME_ND,
   LATITUDE, LONGITUDE, DMS_LATITUDE, DMS_LONGITUDE)
VALUES
  ('PPL', 'US', 'US', 'New York', 'New York', 'NEWYORK', 'New York', 'New York', 40.71427, -74.00597, 404251, -740021),
  ('PPL', 'US', 'US', 'Newark', 'Newark', 'NEWARK', 'New Jersey', 'New Jersey', 40.73566, -74.17237, 404408, -741021),
  ('PPL', 'US', 'US', 'New Orleans', 'New Orleans', 'NEWORLEANS', 'Louisiana', 'Louisiana', 29.95465, -90.07507, 295717, -900430),
  ('PPLC', 'UK', 'GB', 'London', 'London', 'LONDON', 'England', 'England', 51.5072, -0.1275, 513026, -739),
  ('PPL', 'CA', 'CA', 'London', 'London', 'LONDON', 'Ontario', 'Ontario', 42.98339, -81.23304, 425900, -811359),
  ('PPLC', 'FR', 'FR', 'Paris', 'Paris', 'PARIS', 'Ile-de-France', 'Ile-de-France', 48.8567, 2.3522, 485124, 22108);
