-- Stand-in for SQL Server: the PostgreSQL data behind the TDS stand-in (Program.cs).
-- Run as the postgres superuser: psql -v ON_ERROR_STOP=1 -f seed.sql
DROP DATABASE IF EXISTS apsic WITH (FORCE);
DROP ROLE IF EXISTS portal;
CREATE ROLE portal LOGIN PASSWORD 'Portal2026';
CREATE DATABASE apsic OWNER portal;
\connect apsic
SET ROLE portal;

CREATE TABLE EmployeeReceipts (
    CompanyId integer NOT NULL,
    EmployeeId integer NOT NULL,
    PayDate date NOT NULL,
    Concept varchar(100) NOT NULL,
    Salary numeric(12, 2) NOT NULL,
    ReceiptId varchar(40),
    Stamped boolean NOT NULL
);

INSERT INTO EmployeeReceipts VALUES
    (1, 2, '2026-11-15', 'Sueldo primera quincena', 15250.50, 'A1B2-0001', true),
    (1, 2, '2026-11-30', 'Sueldo segunda quincena', 15250.50, NULL, false),
    (1, 3, '2026-11-15', 'Sueldo primera quincena', 9800.00, 'A1B2-0002', true),
    (2, 2, '2026-11-30', 'Honorarios', 22000.75, 'C3D4-0001', true);

CREATE FUNCTION GetPortalEmployeeInformationOtherReport(company integer, employee integer)
RETURNS SETOF EmployeeReceipts LANGUAGE sql STABLE AS $$
    SELECT * FROM EmployeeReceipts
    WHERE CompanyId = company AND EmployeeId = employee
    ORDER BY PayDate;
$$;
