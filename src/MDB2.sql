-- MDB2: サービスコードと作業記録
CREATE TABLE ServiceCode (Code INTEGER PRIMARY KEY, Contents TEXT);
CREATE TABLE WorkRecord (ID INTEGER PRIMARY KEY, WorkDate TEXT, StartTime TEXT, EndTime TEXT, CustomerID TEXT,
    CustomerName TEXT, ServiceCode INTEGER, ServiceName TEXT, StaffCode INTEGER, WorkTime INTEGER);
