-- BDAnv_<licence>_<year>: one stored sales total per day (T-SQL; sqlite3 also runs it).
CREATE TABLE AnvVtaTot (AnvVtaTot_Fecha DATETIME, AnvVtaTot_Importe DECIMAL(18,2));
