-- The SQLite database of the SQL Server stand-in (stubs/SqlServer), made fresh at each start.
-- Batches are separated by GO lines; CREATE PROCEDURE name @p ... AS <body> defines a procedure.

-- The stand-in's journal of calls to procedures that this file does not define:
-- one row a parameter, in the order sent (a call without parameters: one row, Ordinal 0).
CREATE TABLE ProcCall (CallNo INTEGER, ProcName TEXT, Ordinal INTEGER, ParamName TEXT, ParamValue TEXT);

-- approval pages (ApprovalHandler*.aspx)
CREATE TABLE IF NOT EXISTS tblPreCostHdr (CostNo INTEGER PRIMARY KEY, CostSno INTEGER, AppFlag TEXT, App_UserId INTEGER, AppDt TEXT, CostDt, EnqNo, EnqDt, CostSize, OrderType, GarmentId, SeasonId, BuyerId, Curr, ArrivedPrice_Factory, TargetPrice_Factory, ArrivedPrice_Buyer, TargetPrice_Buyer, OrderNo, Style, FabricCost, TrimCost, ProcessCost, ProfitPer, Profit, Qty, Qty_UOMId, Fabric, Status, WithGSP, Merch_UserId, FinYear, Fabric_AllowPer, Group1_FGTotal, Group2_FGTotal, Group3_FGTotal, Group4_FGTotal, Group1_FNTotal, Group2_FNTotal, Group3_FNTotal, Group4_FNTotal, Trims_GTotal, Trims_NTotal, Trims_AllowPer, Process_GTotal, Process_NTotal, Process_AllowPer, Created_UserId, Created_Date, Modify_UserId, Modify_Date, AdjOper, AdjValue, Amended, CnfGroup, ImageId, DivId, CompanyId, FactoryNameId);
CREATE TABLE IF NOT EXISTS tblFactoryCostHdr (CostNo INTEGER PRIMARY KEY, CostSno INTEGER, Ref_CostNo INTEGER, FinFactoryPrice REAL, Approved TEXT, App_UserId INTEGER, AppDt TEXT, CostDt, EnqNo, EnqDt, CostSize, OrderType, GarmentId, SeasonId, BuyerId, Curr, ArrivedPrice_Factory, TargetPrice_Factory, ArrivedPrice_Buyer, TargetPrice_Buyer, OrderNo, Style, FabricCost, TrimCost, ProcessCost, ProfitPer, Profit, Qty, Qty_UOMId, Fabric, Status, WithGSP, Merch_UserId, FinYear, Fabric_AllowPer, Group1_FGTotal, Group2_FGTotal, Group3_FGTotal, Group4_FGTotal, Group1_FNTotal, Group2_FNTotal, Group3_FNTotal, Group4_FNTotal, Trims_GTotal, Trims_NTotal, Trims_AllowPer, Process_GTotal, Process_NTotal, Process_AllowPer, Created_UserId, Created_Date, Modify_UserId, Modify_Date, AdjOper, AdjValue, Amended, CnfGroup, ImageId, DivId, CompanyId, FactoryNameId);
CREATE TABLE IF NOT EXISTS tblPreCostFabricDtl (CostNo INTEGER, FabId, Cons, Cons_UOMId, Rate, Rate_UOMId, Currc, Cost_Dzn, MainFabric, GroupList, Source, SupplierId, Remarks, FromQuasanix, StylishId, Slno);
CREATE TABLE IF NOT EXISTS tblFactoryCostFabricDtl (CostNo INTEGER, FabId, Cons, Cons_UOMId, Rate, Rate_UOMId, Currc, Cost_Dzn, MainFabric, GroupList, Source, SupplierId, Remarks, FromQuasanix, StylishId, Slno);
CREATE TABLE IF NOT EXISTS tblPreCostTrimDtl (CostNo INTEGER, TrimId, Cons, Cons_UOMId, Rate, Rate_UOMId, Currc, Cost_Dzn, Source, SupplierId, Remarks, FromQuasanix, StylishId, Slno, GroupList);
CREATE TABLE IF NOT EXISTS tblFactoryCostTrimDtl (CostNo INTEGER, TrimId, Cons, Cons_UOMId, Rate, Rate_UOMId, Currc, Cost_Dzn, Source, SupplierId, Remarks, FromQuasanix, StylishId, Slno, GroupList);
CREATE TABLE IF NOT EXISTS tblPreCostProcessDtl (CostNo INTEGER, Process, ProdProcessId, Currc, Cost_Dzn, SupplierId, Remarks, FromQuasanix, StylishId, Slno, GroupList);
CREATE TABLE IF NOT EXISTS tblFactoryCostProcessDtl (CostNo INTEGER, Process, ProdProcessId, Currc, Cost_Dzn, SupplierId, Remarks, FromQuasanix, StylishId, Slno, GroupList);
CREATE TABLE IF NOT EXISTS tblPreCostBreakDownDtl (CostNo INTEGER, CostBreakDown, Currc, Group1, Group2, Group3, Group4, Cost_Break_Type, Slno);
CREATE TABLE IF NOT EXISTS tblFactoryCostBreakDownDtl (CostNo INTEGER, CostBreakDown, Currc, Group1, Group2, Group3, Group4, Cost_Break_Type, Slno);
CREATE TABLE IF NOT EXISTS tblOrderHdr (IpoNo INTEGER, F_CostNo INTEGER);
CREATE TABLE IF NOT EXISTS tblOrderDtl (IpoNo INTEGER, OrderId INTEGER);
CREATE TABLE IF NOT EXISTS tblWoHdr (WoNo INTEGER, IpoNo INTEGER);
CREATE TABLE IF NOT EXISTS tblWoDtl (WoNo INTEGER, Rate REAL);
CREATE TABLE IF NOT EXISTS tblLCRequestDtl (OrderId INTEGER, FactoryFOB REAL);

-- server-utilities
CREATE TABLE IF NOT EXISTS tblImageMst (ImageId INTEGER, ImageData BLOB);
CREATE TABLE IF NOT EXISTS tblOrderImageDtl (Ipono TEXT, ImageId INTEGER);
CREATE TABLE IF NOT EXISTS tblSampleHdr (SampNo INTEGER, SamplePict BLOB);

-- stores-other
CREATE TABLE IF NOT EXISTS tblcmnfiremaildtl (Refid INTEGER);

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

-- masters
CREATE TABLE IF NOT EXISTS tblBuyerMst (BuyerId INTEGER, Buyer TEXT, ShCode TEXT);
CREATE TABLE IF NOT EXISTS tblBuyerLog (BuyerId INTEGER, UserId INTEGER, SLNO INTEGER);
CREATE TABLE IF NOT EXISTS tblUserMst (UserId INTEGER);
CREATE TABLE IF NOT EXISTS tblAssortDtl (OrderID INTEGER, Asize TEXT, SizeSlno INTEGER);
CREATE TABLE IF NOT EXISTS tblGarCompMst (GarmentID INTEGER, ComponentID INTEGER, Slno INTEGER);
CREATE TABLE IF NOT EXISTS tblComponentMst (ComponentID INTEGER, Component TEXT, CType TEXT);
