-- MDB1: スタッフと利用者
CREATE TABLE Staff (StaffCode INTEGER PRIMARY KEY, Email TEXT);
CREATE TABLE Customer (CustomID TEXT PRIMARY KEY, LastName TEXT, FirstName TEXT);
