-- The SQLite database of the SQL Server stand-in (stubs/SqlServer), made fresh at each start.
-- Batches are separated by GO lines; CREATE PROCEDURE name @p ... AS <body> defines a procedure.

-- The stand-in's journal of calls to procedures that this file does not define:
-- one row a parameter, in the order sent (a call without parameters: one row, Ordinal 0).
CREATE TABLE ProcCall (CallNo INTEGER, ProcName TEXT, Ordinal INTEGER, ParamName TEXT, ParamValue TEXT);

-- production
-- Masters and defaults that DefaultDetails and DefaultRet read.
CREATE TABLE IF NOT EXISTS tblYarnMst (YarnID INTEGER, YarnName TEXT, ItemCode TEXT, Width TEXT, Color TEXT, Rate FLOAT, TypeID INTEGER, ContentID INTEGER, CountID INTEGER);
CREATE TABLE IF NOT EXISTS tblFabricMst (FabID INTEGER, WeavenID INTEGER, ItemCode TEXT, GSM TEXT, Color TEXT, Rate FLOAT, TypeID INTEGER, ContentID INTEGER, CountID INTEGER);
CREATE TABLE IF NOT EXISTS tblTrimMst (TrimID INTEGER, ItemDesc TEXT, TypeID INTEGER, ContentID INTEGER, ItemCode TEXT, ITColor TEXT, ITSize TEXT, ITStyle TEXT);
CREATE TABLE IF NOT EXISTS tblTypeMst (TypeID INTEGER, ItemType TEXT);
CREATE TABLE IF NOT EXISTS tblContentMst (ContentID INTEGER, Content TEXT);
CREATE TABLE IF NOT EXISTS tblCountMst (CountID INTEGER, Counts TEXT);
CREATE TABLE IF NOT EXISTS tblLoadDtl (ItemID INTEGER, GarType TEXT, Type TEXT, SLNo INTEGER);
CREATE TABLE IF NOT EXISTS tblProdProcessMst (ProdProcessId INTEGER, ProdName TEXT, ProdPurchase TEXT);
CREATE TABLE IF NOT EXISTS tblDefaultDtl (GarmentID INTEGER, ItemID INTEGER, Type TEXT, SLNo INTEGER);
CREATE TABLE IF NOT EXISTS FabricMst (FabID INTEGER, ItemType TEXT, TypeID INTEGER, Content TEXT, ContentID INTEGER, WeavenType TEXT, WeavenID INTEGER, ItemCode TEXT, Color TEXT, Counts TEXT, CountID INTEGER, GSM TEXT);
CREATE TABLE IF NOT EXISTS QryTrimMst (TrimID INTEGER, ItemType TEXT, TypeID INTEGER, Content TEXT, ContentID INTEGER, ItemCode TEXT, ItemDesc TEXT, ITColor TEXT, ITSize TEXT, ITStyle TEXT);
-- Measurements (MeasurementRet): the order's sizes, measurement cells and components.
CREATE TABLE IF NOT EXISTS tblAssortDtl (OrderID INTEGER, ColorId INTEGER, Color TEXT, ASize TEXT, SizeId INTEGER, SizeSlNo INTEGER, Qty FLOAT);
CREATE TABLE IF NOT EXISTS tblMeasurementDtl (OrderID INTEGER, ComponentID INTEGER, RowSlNo INTEGER, SizeSlNo INTEGER, WashType TEXT, SizeCaption TEXT, SizeText TEXT);
CREATE TABLE IF NOT EXISTS tblComponentMst (ComponentID INTEGER, Component TEXT);
-- Production plans (TargetSaveMove).
CREATE TABLE IF NOT EXISTS tblProdPlannerHdr (ProdPlanID INTEGER, StartDt TEXT, EndDt TEXT);
CREATE TABLE IF NOT EXISTS tblProdPlannerLineDtl (ProdPlanID INTEGER, LineId INTEGER);
CREATE TABLE IF NOT EXISTS tblDayWisePlanQty (ProdPlanID INTEGER);
-- Work orders, daily production (Update_DailyProd; CurColName/PrevColNameRet name a process's quantity column),
-- order colours and trim specs (the regenerations and the work-order procedures below).
CREATE TABLE IF NOT EXISTS tblWoDtl (WoNo INTEGER, OrderId INTEGER, Color TEXT, ColorId INTEGER, ASize TEXT, SizeId INTEGER, WOQty FLOAT, AllowQty FLOAT, Allow FLOAT, Rate FLOAT, RowType TEXT, Factory_Delivery_Date TEXT, CutQty FLOAT, StitchQty FLOAT);
CREATE TABLE IF NOT EXISTS tblDailyProdDtl (ProdNo INTEGER, WoNo INTEGER, Color TEXT, ASize TEXT, ProdProcessId INTEGER, nQty FLOAT, RetQty FLOAT);
CREATE TABLE IF NOT EXISTS tblOrderDtl (OrderId INTEGER, OrderNo TEXT, Color TEXT, ColorId INTEGER, FactoryPrice FLOAT, Factory_Delivery_Date TEXT, BuyerPrice FLOAT, ShipDt TEXT);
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
CREATE PROCEDURE rWoSizeWiseDetRet @OrderId, @ColorId, @WoNo AS
SELECT A.SizeId, A.Qty AS OrderQty, W.WOQty AS EnterQty, W.AllowQty, A.Qty - W.WOQty AS BalQty, W.Allow, W.Rate
FROM tblAssortDtl A JOIN tblWoDtl W ON W.OrderId = A.OrderID AND W.ColorId = A.ColorId AND W.SizeId = A.SizeId
WHERE A.OrderID = @OrderId AND A.ColorId = @ColorId AND W.WoNo = @WoNo ORDER BY A.SizeSlNo
GO
CREATE PROCEDURE mRetWodtl @WoNo AS
SELECT DISTINCT RowType AS Type, Color, ColorId FROM tblWoDtl WHERE WoNo = @WoNo ORDER BY ColorId
GO
CREATE PROCEDURE mRetSizewisedetRet @OrderId, @ColorId, @WoNo AS
SELECT A.SizeId, A.Qty AS OrderQty, W.WOQty AS EnterQty, A.Qty - W.WOQty AS BalQty
FROM tblAssortDtl A JOIN tblWoDtl W ON W.OrderId = A.OrderID AND W.ColorId = A.ColorId AND W.SizeId = A.SizeId
WHERE A.OrderID = @OrderId AND A.ColorId = @ColorId AND W.WoNo = @WoNo ORDER BY A.SizeSlNo
GO
CREATE PROCEDURE mRetSizewisedetRet_Ex @OrderId, @ColorId, @WoNo, @CutSlipNo AS
SELECT A.SizeId, A.Qty AS OrderQty, W.WOQty AS EnterQty, A.Qty - W.WOQty AS BalQty
FROM tblAssortDtl A JOIN tblWoDtl W ON W.OrderId = A.OrderID AND W.ColorId = A.ColorId AND W.SizeId = A.SizeId
WHERE A.OrderID = @OrderId AND A.ColorId = @ColorId AND W.WoNo = @WoNo ORDER BY A.SizeSlNo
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
