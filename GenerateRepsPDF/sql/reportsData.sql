-- Stored reports of each client and branch (T-SQL; sqlite3 also runs it for the stand-in).
-- reportesDatos* hold Base64 text of AES-CBC over Base64 of the GZip of the reports' JSON.
CREATE TABLE reportsData (
    cliente INT NOT NULL,
    sucursal VARCHAR(10) NOT NULL,
    descripcion VARCHAR(100),
    reportesDatos TEXT,
    reportesDatosTemp TEXT,
    reportesDatos98 TEXT,
    reportesDatos98Temp TEXT,
    status INT,
    status98 INT
);
