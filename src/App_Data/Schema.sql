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
CREATE TABLE IF NOT EXISTS tblOrderHdr (IpoNo INTEGER, F_CostNo INTEGER, TAStatus TEXT);
CREATE TABLE IF NOT EXISTS tblOrderDtl (IpoNo INTEGER, OrderId INTEGER, OrderNo TEXT, Color TEXT, ColorId INTEGER, FactoryPrice FLOAT, Factory_Delivery_Date TEXT, BuyerPrice FLOAT, ShipDt TEXT);
CREATE TABLE IF NOT EXISTS tblWoHdr (WoNo INTEGER, IpoNo INTEGER);
CREATE TABLE IF NOT EXISTS tblWoDtl (WoNo INTEGER, Rate REAL, OrderId INTEGER, Color TEXT, ColorId INTEGER, ASize TEXT, SizeId INTEGER, WOQty FLOAT, AllowQty FLOAT, Allow FLOAT, RowType TEXT, Factory_Delivery_Date TEXT, CutQty FLOAT, StitchQty FLOAT);
CREATE TABLE IF NOT EXISTS tblLCRequestDtl (OrderId INTEGER, FactoryFOB REAL);

-- server-utilities
CREATE TABLE IF NOT EXISTS tblImageMst (ImageId INTEGER, ImageData BLOB);
CREATE TABLE IF NOT EXISTS tblOrderImageDtl (Ipono TEXT, ImageId INTEGER);
CREATE TABLE IF NOT EXISTS tblSampleHdr (SampNo INTEGER, SamplePict BLOB, SamplesNo INTEGER, SampDate TEXT, BuyerID INTEGER, GarmentId INTEGER, CountryID INTEGER, CompId INTEGER, Quantity INTEGER, Instructions TEXT, PatternType TEXT, Purpose TEXT, FabricWash TEXT, GMtWash TEXT, DelReqDate TEXT, MFinished TEXT, JobNo INTEGER, JobDAte TEXT, JToBeCompDate TEXT, JRevived TEXT, JStorage TEXT, JCompDate TEXT, JRemarks TEXT, UserId INTEGER, Style TEXT, WashDesc TEXT, EnqNo INTEGER, OrderId INTEGER, Type TEXT, SBoth TEXT, Others TEXT, OrderNo TEXT, IpoNo INTEGER, ORderDT TEXT, SampleType TEXT, GarmentType TEXT, FabType TEXT, GSM TEXT, Wgt TEXT, AppDt TEXT, Approved TEXT, ArtNo TEXT, Reference TEXT, JobTime TEXT, JobStartDate TEXT, Status TEXT, AppPerson TEXT, AppRemarks TEXT, ReqTime TEXT, ImporterID INTEGER, ModelNo TEXT, WITHGSP TEXT, Fabric TEXT, PackingIns TEXT, SuppId INTEGER, SeasonId INTEGER, UOMId INTEGER, CostNo INTEGER, Amendhis TEXT, TAStatus TEXT);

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
CREATE TABLE IF NOT EXISTS tblUserMst (UserId INTEGER, UserName TEXT);
CREATE TABLE IF NOT EXISTS tblAssortDtl (OrderID INTEGER, Asize TEXT, SizeSlno INTEGER, ColorId INTEGER, Color TEXT, SizeId INTEGER, Qty FLOAT);
CREATE TABLE IF NOT EXISTS tblGarCompMst (GarmentID INTEGER, ComponentID INTEGER, Slno INTEGER);
CREATE TABLE IF NOT EXISTS tblComponentMst (ComponentID INTEGER, Component TEXT, CType TEXT);

-- merchandising and critical-path
-- Time and action (critical path): Service.asmx.vb Insert/UpdateCriticalPath, WovenService.CriticalPath.vb
-- (InsertDetails, DeleteCriticalPath, InsertWIP, UpdateTask); ViewColorStylewise is a view in the real database.
CREATE TABLE IF NOT EXISTS tblCPhdr (TANo INTEGER PRIMARY KEY AUTOINCREMENT, TADt TEXT, CompanyId INTEGER, BuyerId INTEGER, OrderNo TEXT, Style TEXT, Type TEXT, Ipono INTEGER, SampleId INTEGER, PlanDtBasedOn TEXT, PlanDtType TEXT, PlanBaseDate TEXT, EntryUserId INTEGER, EntryDt TEXT, LstModifyId INTEGER, LstUpdDt TEXT, Closed INTEGER, Template_Type TEXT);
CREATE TABLE IF NOT EXISTS tblCPdtl (TANo INTEGER, TrackId INTEGER, First_PlannedDt TEXT, PlannedDt TEXT, LeadDays INTEGER, Depend_TrackId INTEGER, TASlno INTEGER, TaskGroup TEXT);
CREATE TABLE IF NOT EXISTS tblCPuserdtl (TANo INTEGER, TrackID INTEGER, ColorID INTEGER, UserID INTEGER, ActualDt TEXT, Status TEXT, Remarks TEXT);
CREATE TABLE IF NOT EXISTS tblCPhistorydtl (TANo INTEGER, TrackID INTEGER, ColorID INTEGER, UserID INTEGER, WIPDt TEXT, WIP TEXT, Slno INTEGER);
CREATE TABLE IF NOT EXISTS ViewColorStylewise (IPOno INTEGER, ColorID INTEGER);
CREATE TABLE IF NOT EXISTS tblTrackMst (TrackId INTEGER, TrackName TEXT);
CREATE TABLE IF NOT EXISTS tblTrackAssign (TrackId INTEGER, Type TEXT, DependID INTEGER, Days INTEGER, slNo INTEGER);
-- Buyer comments (BuyerCmntRet).
CREATE TABLE IF NOT EXISTS tblGarmentMst (GarmentId INTEGER, Garment TEXT);
CREATE TABLE IF NOT EXISTS tblSeasonMst (SeasonId INTEGER, Season TEXT);
CREATE TABLE IF NOT EXISTS tblCommentHdr (CommentNo INTEGER, BuyerId INTEGER, GarmentId INTEGER, SeasonId INTEGER);
CREATE TABLE IF NOT EXISTS tblCommentDtl (CommentNo INTEGER, TrackId INTEGER, CommentDt TEXT, SubmitDt TEXT, AppDt TEXT, Comments TEXT, Remarks TEXT, SlNo INTEGER);
-- Samples (SampleRet, SampleTranRet; TAStatus from the critical path).
CREATE TABLE IF NOT EXISTS tblCountryMst (CountryID INTEGER, Country TEXT);
CREATE TABLE IF NOT EXISTS tblCompanyMst (CompanyID INTEGER, Company TEXT);
CREATE TABLE IF NOT EXISTS tblEnqHdr (EnqNo INTEGER, EnqsNo INTEGER, EnqDt TEXT);
CREATE TABLE IF NOT EXISTS CostHdr (CostNo INTEGER, CostsNo INTEGER, CostDt TEXT);
CREATE TABLE IF NOT EXISTS tblUomMst (UOMId INTEGER, UOMDesc TEXT, UOMCode TEXT);
CREATE TABLE IF NOT EXISTS KPurchaseUnit (TypeId INTEGER, UnitName TEXT);
CREATE TABLE IF NOT EXISTS tblSampleAssort (SampNo INTEGER, ColorId INTEGER, Colour TEXT, ASize TEXT, SizeSlNo INTEGER, ColorSlNo INTEGER, OrdQty INTEGER);
CREATE TABLE IF NOT EXISTS tblSampleFabricDtl (SampNo INTEGER, FabID INTEGER, Position TEXT, Fabric_ColorId INTEGER, Garment_ColorId INTEGER, Qty REAL, Cons REAL, UOMId INTEGER, Allow REAL, TotCons REAL, StylishId INTEGER, FromQuasanix TEXT, MainFabric TEXT, Source TEXT, SuppId INTEGER, Remarks TEXT, Color TEXT, Unit TEXT, SLNO INTEGER);
CREATE TABLE IF NOT EXISTS tblFabricMst (FabID INTEGER, ItemCode TEXT, TypeID INTEGER, WeavenID INTEGER, ContentID INTEGER, CountID INTEGER, Rate REAL, Width TEXT, OpStock REAL, StockQty REAL, GSM TEXT, Color TEXT);
CREATE TABLE IF NOT EXISTS tblTypeMst (TypeID INTEGER, ItemType TEXT);
CREATE TABLE IF NOT EXISTS tblContentMst (ContentID INTEGER, Content TEXT);
CREATE TABLE IF NOT EXISTS tblCountMst (CountID INTEGER, Counts TEXT);
CREATE TABLE IF NOT EXISTS tblColorMst (ColorId INTEGER, ColorDesc TEXT);
CREATE TABLE IF NOT EXISTS tblStylishMst (StylishId INTEGER, StylishDesc TEXT);
CREATE TABLE IF NOT EXISTS tblGenMst (AccId INTEGER, AccName TEXT);
CREATE TABLE IF NOT EXISTS tblSampleTrims (SampNo INTEGER, TrimID INTEGER, Garment_ColorId INTEGER, GrSize TEXT, Qty REAL, Cons REAL, Price REAL, UOMId INTEGER, Allow REAL, TotCons REAL, StylishId INTEGER, FromQuasanix TEXT, Source TEXT, SuppId INTEGER, Remarks TEXT, Unit TEXT, TSLNO INTEGER);
CREATE TABLE IF NOT EXISTS tblTrimMst (TrimID INTEGER, ItemDesc TEXT, TypeID INTEGER, ContentID INTEGER, ItemCode TEXT, ITColor TEXT, ITSize TEXT, ITStyle TEXT, OpStock REAL, StockQty REAL);
CREATE TABLE IF NOT EXISTS tblProdProcessMst (ProdProcessId INTEGER, ProdName TEXT, ProdPurchase TEXT);
CREATE TABLE IF NOT EXISTS tblSampleProdDtl (SampNo INTEGER, ProdProcessID INTEGER, SLNO INTEGER);
CREATE TABLE IF NOT EXISTS tblSampApp (SampNo INTEGER, AppDesc TEXT, ExpDt TEXT, SLNO INTEGER);
-- Tables that the procedure bodies below read.
CREATE TABLE IF NOT EXISTS tblPurHdr (PoNo INTEGER);
GO
-- GetBuyerMaxNo and GetSalesMaxNo read column 0 of the first row: the next document number.
CREATE PROCEDURE zMaxBuyer AS
SELECT ifnull(MAX(IpoNo), 0) + 1 AS MaxIpoNo FROM tblOrderHdr
GO
CREATE PROCEDURE rMaxSales AS
SELECT ifnull(MAX(PoNo), 0) + 1 AS MaxPoNo FROM tblPurHdr
GO
-- OrderSlnoInsert numbers the orders of each IPO from the rows it reads by name (Ipono, OrderId), in IPO order.
CREATE PROCEDURE TempSlnoRet AS
SELECT IpoNo AS Ipono, OrderId FROM tblOrderDtl ORDER BY IpoNo, OrderId
GO

-- production
-- Masters and defaults that DefaultDetails and DefaultRet read.
CREATE TABLE IF NOT EXISTS tblYarnMst (YarnID INTEGER, YarnName TEXT, ItemCode TEXT, Width TEXT, Color TEXT, Rate FLOAT, TypeID INTEGER, ContentID INTEGER, CountID INTEGER);
CREATE TABLE IF NOT EXISTS tblLoadDtl (ItemID INTEGER, GarType TEXT, Type TEXT, SLNo INTEGER);
CREATE TABLE IF NOT EXISTS tblDefaultDtl (GarmentID INTEGER, ItemID INTEGER, Type TEXT, SLNo INTEGER);
CREATE TABLE IF NOT EXISTS FabricMst (FabID INTEGER, ItemType TEXT, TypeID INTEGER, Content TEXT, ContentID INTEGER, WeavenType TEXT, WeavenID INTEGER, ItemCode TEXT, Color TEXT, Counts TEXT, CountID INTEGER, GSM TEXT);
CREATE TABLE IF NOT EXISTS QryTrimMst (TrimID INTEGER, ItemType TEXT, TypeID INTEGER, Content TEXT, ContentID INTEGER, ItemCode TEXT, ItemDesc TEXT, ITColor TEXT, ITSize TEXT, ITStyle TEXT);
-- Measurements (MeasurementRet): the order's sizes, measurement cells and components.
CREATE TABLE IF NOT EXISTS tblMeasurementDtl (OrderID INTEGER, ComponentID INTEGER, RowSlNo INTEGER, SizeSlNo INTEGER, WashType TEXT, SizeCaption TEXT, SizeText TEXT);
-- Production plans (TargetSaveMove).
CREATE TABLE IF NOT EXISTS tblProdPlannerHdr (ProdPlanID INTEGER, StartDt TEXT, EndDt TEXT);
CREATE TABLE IF NOT EXISTS tblProdPlannerLineDtl (ProdPlanID INTEGER, LineId INTEGER);
CREATE TABLE IF NOT EXISTS tblDayWisePlanQty (ProdPlanID INTEGER);
-- Work orders, daily production (Update_DailyProd; CurColName/PrevColNameRet name a process's quantity column),
-- order colours and trim specs (the regenerations and the work-order procedures below).
CREATE TABLE IF NOT EXISTS tblDailyProdDtl (ProdNo INTEGER, WoNo INTEGER, Color TEXT, ASize TEXT, ProdProcessId INTEGER, nQty FLOAT, RetQty FLOAT);
CREATE TABLE IF NOT EXISTS tblTrimSpec (OrderId INTEGER, SpNo INTEGER, TrimId INTEGER, Color TEXT, ASize TEXT, Cons FLOAT, Allow FLOAT, Divide FLOAT, Unit TEXT, InsertId INTEGER, QtyPcs FLOAT, Estimate FLOAT);
GO
-- Work orders (WorkOrderDetNew, WorkOrderRet, WorkOrderRet_CutSlip): sizes, colours and size-wise quantities.
CREATE PROCEDURE rDistinctSize @Ipono AS
SELECT DISTINCT ASize, SizeId, SizeSlNo FROM tblAssortDtl WHERE OrderID = @Ipono ORDER BY SizeSlNo
GO
CREATE PROCEDURE rWorkOrderColorDetNew @Ipono AS
SELECT OrderId, OrderNo, Color, ColorId, FactoryPrice, Factory_Delivery_Date AS FacDelDt, BuyerPrice AS Buyer_Price, ShipDt
FROM tblOrderDtl WHERE OrderId = @Ipono ORDER BY ColorId
GO
CREATE PROCEDURE rWorkOrderSizeDetNew @OrderId, @ColorId AS
SELECT SizeId, SUM(Qty) AS TotalQty FROM tblAssortDtl WHERE OrderID = @OrderId AND ColorId = @ColorId GROUP BY SizeId
GO
CREATE PROCEDURE rWODistinctColorRet @Ipono, @Mode, @WoNo AS
SELECT DISTINCT W.RowType AS Type, O.OrderNo, O.OrderId, O.Color, O.ColorId, W.Factory_Delivery_Date, O.BuyerPrice, O.ShipDt
FROM tblWoDtl W JOIN tblOrderDtl O ON O.OrderId = W.OrderId AND O.ColorId = W.ColorId
WHERE W.WoNo = @WoNo AND W.OrderId = @Ipono ORDER BY O.ColorId
GO
-- The size-wise bodies answer one row for each size of the order (as rDistinctSize lists them), 0 where the
-- colour or the work order has none; Allow and Rate are the colour's, from its work-order lines.
CREATE PROCEDURE rWoSizeWiseDetRet @OrderId, @ColorId, @WoNo AS
SELECT D.SizeId, ifnull(A.Qty, 0) AS OrderQty, ifnull(W.WOQty, 0) AS EnterQty, ifnull(W.AllowQty, 0) AS AllowQty, ifnull(A.Qty, 0) - ifnull(W.WOQty, 0) AS BalQty,
 ifnull(C.Allow, 0) AS Allow, ifnull(C.Rate, 0) AS Rate
FROM (SELECT DISTINCT ASize, SizeId, SizeSlNo FROM tblAssortDtl WHERE OrderID = @OrderId) D
LEFT JOIN (SELECT SizeId, SUM(Qty) AS Qty FROM tblAssortDtl WHERE OrderID = @OrderId AND ColorId = @ColorId GROUP BY SizeId) A ON A.SizeId = D.SizeId
LEFT JOIN (SELECT SizeId, SUM(WOQty) AS WOQty, SUM(AllowQty) AS AllowQty FROM tblWoDtl WHERE WoNo = @WoNo AND OrderId = @OrderId AND ColorId = @ColorId GROUP BY SizeId) W ON W.SizeId = D.SizeId
LEFT JOIN (SELECT MAX(Allow) AS Allow, MAX(Rate) AS Rate FROM tblWoDtl WHERE WoNo = @WoNo AND OrderId = @OrderId AND ColorId = @ColorId) C
ORDER BY D.SizeSlNo
GO
CREATE PROCEDURE mRetWodtl @WoNo AS
SELECT DISTINCT RowType AS Type, Color, ColorId FROM tblWoDtl WHERE WoNo = @WoNo ORDER BY ColorId
GO
CREATE PROCEDURE mRetSizewisedetRet @OrderId, @ColorId, @WoNo AS
SELECT D.SizeId, ifnull(A.Qty, 0) AS OrderQty, ifnull(W.WOQty, 0) AS EnterQty, ifnull(A.Qty, 0) - ifnull(W.WOQty, 0) AS BalQty
FROM (SELECT DISTINCT ASize, SizeId, SizeSlNo FROM tblAssortDtl WHERE OrderID = @OrderId) D
LEFT JOIN (SELECT SizeId, SUM(Qty) AS Qty FROM tblAssortDtl WHERE OrderID = @OrderId AND ColorId = @ColorId GROUP BY SizeId) A ON A.SizeId = D.SizeId
LEFT JOIN (SELECT SizeId, SUM(WOQty) AS WOQty FROM tblWoDtl WHERE WoNo = @WoNo AND OrderId = @OrderId AND ColorId = @ColorId GROUP BY SizeId) W ON W.SizeId = D.SizeId
ORDER BY D.SizeSlNo
GO
CREATE PROCEDURE mRetSizewisedetRet_Ex @OrderId, @ColorId, @WoNo, @CutSlipNo AS
SELECT D.SizeId, ifnull(A.Qty, 0) AS OrderQty, ifnull(W.WOQty, 0) AS EnterQty, ifnull(A.Qty, 0) - ifnull(W.WOQty, 0) AS BalQty
FROM (SELECT DISTINCT ASize, SizeId, SizeSlNo FROM tblAssortDtl WHERE OrderID = @OrderId) D
LEFT JOIN (SELECT SizeId, SUM(Qty) AS Qty FROM tblAssortDtl WHERE OrderID = @OrderId AND ColorId = @ColorId GROUP BY SizeId) A ON A.SizeId = D.SizeId
LEFT JOIN (SELECT SizeId, SUM(WOQty) AS WOQty FROM tblWoDtl WHERE WoNo = @WoNo AND OrderId = @OrderId AND ColorId = @ColorId GROUP BY SizeId) W ON W.SizeId = D.SizeId
ORDER BY D.SizeSlNo
GO
-- A work order with production entries may not be deleted: Nos counts them.
CREATE PROCEDURE bWoValidation @Wono AS
SELECT COUNT(*) AS Nos FROM tblDailyProdDtl WHERE WoNo = @Wono
GO
-- Regenerations (RegenerateBOM, RegenerateOrder): the order's trim specs and assorted quantities.
CREATE PROCEDURE rBOMRegenTrim @OrderId, @WoNo AS
SELECT TrimId, SpNo, Color, ASize, Cons, Divide, Unit, InsertId FROM tblTrimSpec WHERE OrderId = @OrderId ORDER BY SpNo
GO
CREATE PROCEDURE rTrimSpecDet @OrderId AS
SELECT SpNo, Color, ASize, Cons, Allow, Divide FROM tblTrimSpec WHERE OrderId = @OrderId ORDER BY SpNo
GO
-- @Type: 4 colour and size, 3 size only, 2 colour only, 1 neither.
CREATE PROCEDURE rGetTrimOptionWise @OrderId, @Color, @ASize, @Type AS
SELECT ifnull(SUM(Qty), 0) AS ExactQty FROM tblAssortDtl
WHERE OrderID = @OrderId AND (@Type IN (1, 3) OR Color = @Color) AND (@Type IN (1, 2) OR ASize = @ASize)
GO
-- Daily production: the next production number, and entries already made for the next process.
CREATE PROCEDURE rDlyProdMaxNo AS
SELECT ifnull(MAX(ProdNo), 0) + 1 AS MaxProdNo FROM tblDailyProdDtl
GO
CREATE PROCEDURE rDlyProdCheckForDeletion @WoNo, @CurProdProcessId, @NextProdProcessId, @FstProc, @ColorCond AS
SELECT COUNT(*) AS Nos FROM tblDailyProdDtl WHERE WoNo = @WoNo AND ProdProcessId = @NextProdProcessId
GO
-- ProdProcessSummary: the processes with entries for the work order, then its lines.
CREATE PROCEDURE rWoProductionRet @WoNo AS
SELECT DISTINCT P.ProdProcessId, P.ProdName FROM tblProdProcessMst P JOIN tblDailyProdDtl D ON D.ProdProcessId = P.ProdProcessId
WHERE D.WoNo = @WoNo ORDER BY P.ProdProcessId;
SELECT * FROM tblWoDtl WHERE WoNo = @WoNo ORDER BY ColorId, SizeId
