-- The SQLite database of the SQL Server stand-in (stubs/SqlServer), made fresh at each start.
-- Batches are separated by GO lines; CREATE PROCEDURE name @p ... AS <body> defines a procedure.

-- The stand-in's journal of calls to procedures that this file does not define:
-- one row a parameter, in the order sent (a call without parameters: one row, Ordinal 0).
CREATE TABLE ProcCall (CallNo INTEGER, ProcName TEXT, Ordinal INTEGER, ParamName TEXT, ParamValue TEXT);

-- masters
CREATE TABLE IF NOT EXISTS tblBuyerMst (BuyerId INTEGER, Buyer TEXT, ShCode TEXT);
CREATE TABLE IF NOT EXISTS tblBuyerLog (BuyerId INTEGER, UserId INTEGER, SLNO INTEGER);
CREATE TABLE IF NOT EXISTS tblUserMst (UserId INTEGER);
CREATE TABLE IF NOT EXISTS tblAssortDtl (OrderID INTEGER, Asize TEXT, SizeSlno INTEGER);
CREATE TABLE IF NOT EXISTS tblGarCompMst (GarmentID INTEGER, ComponentID INTEGER, Slno INTEGER);
CREATE TABLE IF NOT EXISTS tblComponentMst (ComponentID INTEGER, Component TEXT, CType TEXT);
