-- The SQLite database of the SQL Server stand-in (stubs/SqlServer), made fresh at each start.
-- Batches are separated by GO lines; CREATE PROCEDURE name @p ... AS <body> defines a procedure.

-- The stand-in's journal of calls to procedures that this file does not define:
-- one row a parameter, in the order sent (a call without parameters: one row, Ordinal 0).
CREATE TABLE ProcCall (CallNo INTEGER, ProcName TEXT, Ordinal INTEGER, ParamName TEXT, ParamValue TEXT);

-- stores-other
CREATE TABLE IF NOT EXISTS tblcmnfiremaildtl (Refid INTEGER);
