CREATE TABLE apprequestregister (registerno NVARCHAR(10) NOT NULL, dateregister DATETIME NOT NULL, requeststatus INT NOT NULL);
CREATE TABLE itemdir (itemgroup NVARCHAR(20) NOT NULL, itemdscp NVARCHAR(100));
CREATE TABLE redecfacilityunit (deptcode NVARCHAR(20) NOT NULL, itemname NVARCHAR(100) NOT NULL, itemid NVARCHAR(20), calendarlength INT, timeopen DATETIME, timeclose DATETIME);
CREATE TABLE redpmbillagrm (deptcode NVARCHAR(20) NOT NULL, lotno NVARCHAR(20) NOT NULL, itemid NVARCHAR(20), bastt INT);
CREATE TABLE redpmdeptcode (deptcode NVARCHAR(20) NOT NULL, calendar NVARCHAR(50));
