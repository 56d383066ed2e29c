-- The SQLite database of the SQL Server stand-in (stubs/SqlServer), made fresh at each start.
-- Batches are separated by GO lines; CREATE PROCEDURE name @p ... AS <body> defines a procedure.

-- The stand-in's journal of calls to procedures that this file does not define:
-- one row a parameter, in the order sent (a call without parameters: one row, Ordinal 0).
CREATE TABLE ProcCall (CallNo INTEGER, ProcName TEXT, Ordinal INTEGER, ParamName TEXT, ParamValue TEXT);

-- payroll
GO
-- CheckForDeletion reads Nos: how many journalled saves still use the leave (or company) of @FieldId.
CREATE PROCEDURE HPayCheckLeaveDeletion @FieldId AS
SELECT COUNT(*) AS Nos FROM ProcCall
WHERE ProcName IN ('APayEmpLeaveDtlSaveorEdit', 'HPayLeaveAppDtlSave', 'HPayLeaveUpdate', 'APayLeaveDtlSaveOrEdit', 'HPayDailyAttnSave')
  AND ParamName = '@LeaveId' AND CAST(ParamValue AS REAL) = @FieldId
GO
CREATE PROCEDURE HPayCheckCompanyDeletion @FieldId AS
SELECT COUNT(*) AS Nos FROM ProcCall
WHERE ProcName IN ('APayEmployeeSaveorEdit', 'HPayParHdrSave') AND ParamName = '@CompanyId' AND CAST(ParamValue AS REAL) = @FieldId
GO
