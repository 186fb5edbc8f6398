-- Stored procedures the data layer (001_dlsp1) calls, with the parameters its calls send.

CREATE PROCEDURE dbo.add_insert
  @SourceID tinyint,
  @AccountID int,
  @AddLine1 nvarchar(255),
  @AddLine2 nvarchar(255),
  @AddLine3 nvarchar(255),
  @AddPostCode nvarchar(255),
  @AddLine4 nvarchar(255),
  @TelNo nvarchar(255),
  @eMail nvarchar(255),
  @FaxNo nvarchar(255),
  @Contact nvarchar(255),
  @IsDefault bit,
  @TypeName nvarchar(255),
  @TypeID tinyint,
  @CopyAll bit
AS
BEGIN
  SET NOCOUNT ON
  -- CopyAll writes the same address under every address type of the account.
  DECLARE @NewID int
  IF @IsDefault = 1
    UPDATE dbo.add_adr SET IsDefault = 0 WHERE AccountID = @AccountID AND SourceID = @SourceID AND TypeID = @TypeID
  INSERT dbo.add_adr (SourceID, AccountID, AddLine1, AddLine2, AddLine3, AddPostCode, AddLine4, TelNo, eMail, FaxNo, Contact, IsDefault, TypeName, TypeID, UseName, LastUpdated)
  VALUES (@SourceID, @AccountID, @AddLine1, @AddLine2, @AddLine3, @AddPostCode, @AddLine4, @TelNo, @eMail, @FaxNo, @Contact, @IsDefault, @TypeName, @TypeID, 0, getdate())
  SET @NewID = SCOPE_IDENTITY()
  IF @CopyAll = 1
    INSERT dbo.add_adr (SourceID, AccountID, AddLine1, AddLine2, AddLine3, AddPostCode, AddLine4, TelNo, eMail, FaxNo, Contact, IsDefault, TypeName, TypeID, UseName, LastUpdated)
    SELECT @SourceID, @AccountID, @AddLine1, @AddLine2, @AddLine3, @AddPostCode, @AddLine4, @TelNo, @eMail, @FaxNo, @Contact, 1, @TypeName, t.CodeID, 0, getdate()
    FROM dbo.app_lbl_str3 t
    WHERE t.TypeID = 3 AND t.CodeID <> @TypeID
      AND NOT EXISTS (SELECT 1 FROM dbo.add_adr a WHERE a.AccountID = @AccountID AND a.SourceID = @SourceID AND a.TypeID = t.CodeID)
  SELECT @NewID
END
GO

CREATE PROCEDURE dbo.add_load
  @SourceID tinyint,
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  SELECT AddressID, TypeID, TypeName AS [Name], AddLine1 AS Street, AddLine2 AS Line2, AddLine3 AS Line3,
    AddPostCode AS PostCode, AddLine4 AS Country, TelNo, eMail, FaxNo, Contact, IsDefault, isnull(UseName, 0) AS UseName, LastUpdated
  FROM dbo.add_adr WHERE SourceID = @SourceID AND AccountID = @AccountID ORDER BY TypeID, AddressID
END
GO

CREATE PROCEDURE dbo.add_load_ID
  @AddressID int
AS
BEGIN
  SET NOCOUNT ON
  SELECT AddressID, SourceID, AccountID, TypeID, TypeName AS [Name], AddLine1 AS Street, AddLine2 AS Line2, AddLine3 AS Line3,
    AddPostCode AS PostCode, AddLine4 AS Country, TelNo, eMail, FaxNo, Contact, IsDefault, isnull(UseName, 0) AS UseName, LastUpdated
  FROM dbo.add_adr WHERE AddressID = @AddressID
END
GO

CREATE PROCEDURE dbo.add_update
  @AddressID int,
  @AddLine1 nvarchar(255),
  @AddLine2 nvarchar(255),
  @AddLine3 nvarchar(255),
  @AddPostCode nvarchar(255),
  @AddLine4 nvarchar(255),
  @TelNo nvarchar(255),
  @eMail nvarchar(255),
  @FaxNo nvarchar(255),
  @Contact nvarchar(255),
  @IsDefault bit,
  @TypeName nvarchar(255),
  @TypeID tinyint,
  @CopyAll bit,
  @UseName bit
AS
BEGIN
  SET NOCOUNT ON
  DECLARE @AccountID int, @SourceID int
  SELECT @AccountID = AccountID, @SourceID = SourceID FROM dbo.add_adr WHERE AddressID = @AddressID
  IF @IsDefault = 1
    UPDATE dbo.add_adr SET IsDefault = 0 WHERE AccountID = @AccountID AND SourceID = @SourceID AND TypeID = @TypeID
  UPDATE dbo.add_adr SET AddLine1 = @AddLine1, AddLine2 = @AddLine2, AddLine3 = @AddLine3, AddPostCode = @AddPostCode,
    AddLine4 = @AddLine4, TelNo = @TelNo, eMail = @eMail, FaxNo = @FaxNo, Contact = @Contact, IsDefault = @IsDefault,
    TypeName = @TypeName, TypeID = @TypeID, UseName = @UseName, LastUpdated = getdate()
  WHERE AddressID = @AddressID
  IF @CopyAll = 1
    UPDATE dbo.add_adr SET AddLine1 = @AddLine1, AddLine2 = @AddLine2, AddLine3 = @AddLine3, AddPostCode = @AddPostCode,
      AddLine4 = @AddLine4, TelNo = @TelNo, eMail = @eMail, FaxNo = @FaxNo, Contact = @Contact, LastUpdated = getdate()
    WHERE AccountID = @AccountID AND SourceID = @SourceID AND AddressID <> @AddressID
END
GO

CREATE PROCEDURE dbo.admin_attribute_delete_verify
  @AttributeTypeID int,
  @Attribute varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  IF @Attribute = 'inv_mat' UPDATE dbo.inv_in SET MaterialID = 0 WHERE MaterialID = @AttributeTypeID
  ELSE IF @Attribute = 'inv_brd' UPDATE dbo.inv_in SET BrdID = 0 WHERE BrdID = @AttributeTypeID
  ELSE IF @Attribute = 'inv_sz' UPDATE dbo.inv_in SET SizeID = 0 WHERE SizeID = @AttributeTypeID
  ELSE IF @Attribute = 'cu_rg' BEGIN
    UPDATE dbo.sl_acc SET RegionID = 0 WHERE RegionID = @AttributeTypeID
    UPDATE dbo.pl_acc SET RegionID = 0 WHERE RegionID = @AttributeTypeID
  END
  ELSE IF @Attribute = 'disp_methods' BEGIN
    UPDATE dbo.sl_acc SET ShipMethodID = 0 WHERE ShipMethodID = @AttributeTypeID
    UPDATE dbo.pl_acc SET ShipMethodID = 0 WHERE ShipMethodID = @AttributeTypeID
  END
  ELSE IF @Attribute = 'eq_ty' UPDATE dbo.eq_ref SET TypeID = 0 WHERE TypeID = @AttributeTypeID
END
GO

CREATE PROCEDURE dbo.admin_attribute_plant_delete
  @AttributeTypeID int,
  @Attribute varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  IF @Attribute = 'eq_ty' BEGIN
    UPDATE dbo.eq_ref SET TypeID = 0 WHERE TypeID = @AttributeTypeID
    DELETE dbo.eq_ty WHERE CategoryID = @AttributeTypeID
  END
  ELSE RAISERROR('Unknown plant attribute table %s', 16, 1, @Attribute)
END
GO

CREATE PROCEDURE dbo.admin_attribute_plant_insert
  @attributename varchar(255),
  @tablename varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  -- Plant attributes are the plant types (eq_ty categories hold equipment types).
  IF @tablename = 'eq_ty' INSERT dbo.eq_ty (Category, ParentCategoryID) VALUES (@attributename, 0)
  ELSE RAISERROR('Unknown plant attribute table %s', 16, 1, @tablename)
END
GO

CREATE PROCEDURE dbo.admin_delete
  @CodeID int,
  @Attribute varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  -- A code still in use is cleared from the rows that use it first.
  EXEC dbo.admin_attribute_delete_verify @CodeID, @Attribute
  IF @Attribute = 'disp_methods' DELETE dbo.disp_methods WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'inv_mat' DELETE dbo.inv_mat WHERE MaterialID = @CodeID
  ELSE IF @Attribute = 'inv_brd' DELETE dbo.inv_brd WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'cu_rg' DELETE dbo.cu_rg WHERE RegionID = @CodeID
  ELSE IF @Attribute = 'inv_dc_ty' DELETE dbo.inv_dc_ty WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'inv_sz' DELETE dbo.inv_sz WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'inv_rj_ty' DELETE dbo.inv_rj_ty WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'oe_vcr_ty' UPDATE dbo.oe_vcr_ty SET Archived = 1, LastUpdated = getdate() WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'eq_ty' DELETE dbo.eq_ty WHERE CategoryID = @CodeID
  ELSE RAISERROR('Unknown attribute table %s', 16, 1, @Attribute)
END
GO

CREATE PROCEDURE dbo.admin_insert
  @CodeDescription nvarchar(max),
  @tablename varchar(255),
  @Value decimal(19,5),
  @Code nvarchar(255)
AS
BEGIN
  SET NOCOUNT ON
  -- @tablename names the code table; @CodeDescription is its name text, @Code and @Value its code and value.
  IF @tablename = 'disp_methods' INSERT dbo.disp_methods (CodeDescription, Code, Value, LeadTime) VALUES (@CodeDescription, @Code, @Value, 0)
  ELSE IF @tablename = 'inv_mat' INSERT dbo.inv_mat (Material, Code) VALUES (@CodeDescription, @Code)
  ELSE IF @tablename = 'inv_brd' INSERT dbo.inv_brd (CodeName, Code) VALUES (@CodeDescription, @Code)
  ELSE IF @tablename = 'cu_rg' INSERT dbo.cu_rg (Region, Code) VALUES (@CodeDescription, @Code)
  ELSE IF @tablename = 'inv_dc_ty' INSERT dbo.inv_dc_ty (CodeDescription, Code, Value) VALUES (@CodeDescription, @Code, @Value)
  ELSE IF @tablename = 'inv_sz' INSERT dbo.inv_sz (CodeName, Code) VALUES (@CodeDescription, @Code)
  ELSE IF @tablename = 'inv_rj_ty' INSERT dbo.inv_rj_ty (CodeDescription, Code, Value) VALUES (@CodeDescription, @Code, @Value)
  ELSE IF @tablename = 'oe_vcr_ty' INSERT dbo.oe_vcr_ty (CodeDescription, Code, Value, Used, Archived, DateRaised, LastUpdated) VALUES (@CodeDescription, @Code, @Value, 0, 0, getdate(), getdate())
  ELSE IF @tablename = 'eq_ty' INSERT dbo.eq_ty (Category, Code, ParentCategoryID) VALUES (@CodeDescription, @Code, 0)
  ELSE RAISERROR('Unknown attribute table %s', 16, 1, @tablename)
END
GO

CREATE PROCEDURE dbo.admin_update
  @CodeID int,
  @Attribute varchar(255),
  @Description nvarchar(max),
  @Value decimal(19,5),
  @Code nvarchar(255)
AS
BEGIN
  SET NOCOUNT ON
  IF @Attribute = 'disp_methods' UPDATE dbo.disp_methods SET CodeDescription = @Description, Code = @Code, Value = @Value WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'inv_mat' UPDATE dbo.inv_mat SET Material = @Description, Code = @Code WHERE MaterialID = @CodeID
  ELSE IF @Attribute = 'inv_brd' UPDATE dbo.inv_brd SET CodeName = @Description, Code = @Code WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'cu_rg' UPDATE dbo.cu_rg SET Region = @Description, Code = @Code WHERE RegionID = @CodeID
  ELSE IF @Attribute = 'inv_dc_ty' UPDATE dbo.inv_dc_ty SET CodeDescription = @Description, Code = @Code, Value = @Value WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'inv_sz' UPDATE dbo.inv_sz SET CodeName = @Description, Code = @Code WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'inv_rj_ty' UPDATE dbo.inv_rj_ty SET CodeDescription = @Description, Code = @Code, Value = @Value WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'oe_vcr_ty' UPDATE dbo.oe_vcr_ty SET CodeDescription = @Description, Code = @Code, Value = @Value, LastUpdated = getdate() WHERE CodeID = @CodeID
  ELSE IF @Attribute = 'eq_ty' UPDATE dbo.eq_ty SET Category = @Description, Code = @Code WHERE CategoryID = @CodeID
  ELSE RAISERROR('Unknown attribute table %s', 16, 1, @Attribute)
END
GO

CREATE PROCEDURE dbo.bm_assy_nos
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- Where used: the assemblies that list @ItemNumber as a component (Reference is the assembly
  -- the where-used list links to and removes from).
  SELECT p.ItemNumber AS Reference, p.ItemNumber, i.ItemDesc, i.Discontinued, p.Qty AS Quantity, p.LastUpdated
  FROM dbo.bm_prs p LEFT JOIN dbo.inv_in i ON p.ItemNumber = i.ItemNumber
  WHERE p.ChildItem = @ItemNumber ORDER BY p.ItemNumber
END
GO

CREATE PROCEDURE dbo.bm_basic
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- The whole bill of materials below @ItemNumber, one row per component and path. The column
  -- order matches the table that bmDB fills with INSERT ... EXECUTE.
  ;WITH b AS (
    SELECT 1 AS Depth, p.ChildItem AS ItemNumber, p.Qty AS Quantity, p.Qty AS Total, p.ItemNumber AS ParentItem,
      convert(nvarchar(max), p.ItemNumber + '/' + p.ChildItem) AS Path, p.LastUpdated
    FROM dbo.bm_prs p WHERE p.ItemNumber = @ItemNumber
    UNION ALL
    SELECT b.Depth + 1, p.ChildItem, p.Qty, b.Total * p.Qty, p.ItemNumber, b.Path + '/' + p.ChildItem, p.LastUpdated
    FROM dbo.bm_prs p JOIN b ON p.ItemNumber = b.ItemNumber)
  SELECT convert(varchar(50), b.Depth) AS Depth, b.ItemNumber, i.ItemDesc AS [Description], b.Quantity, b.Total,
    convert(decimal(19,2), isnull(i.AvgVal, 0)) AS UnitValue, isnull(u.uomDescription, '') AS Unit, b.ParentItem, b.Path,
    b.LastUpdated, replicate('.', b.Depth - 1) + convert(varchar(10), b.Depth) AS [Level]
  FROM b LEFT JOIN dbo.inv_in i ON b.ItemNumber = i.ItemNumber LEFT JOIN dbo.inv_uom u ON i.uomID = u.uomID
  ORDER BY b.Path
END
GO

CREATE PROCEDURE dbo.bm_childitems
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  SELECT '1' AS Depth, p.ChildItem AS ItemNumber, i.ItemDesc AS [Description], p.Qty AS Quantity, p.Qty AS Total,
    convert(decimal(19,2), isnull(i.AvgVal, 0)) AS UnitValue, isnull(u.uomDescription, '') AS Unit, p.ItemNumber AS ParentItem,
    p.ItemNumber + '/' + p.ChildItem AS Path, p.LastUpdated, '1' AS [Level], i.ItemDesc, i.Discontinued
  FROM dbo.bm_prs p LEFT JOIN dbo.inv_in i ON p.ChildItem = i.ItemNumber LEFT JOIN dbo.inv_uom u ON i.uomID = u.uomID
  WHERE p.ItemNumber = @ItemNumber ORDER BY p.ChildItem
END
GO

CREATE PROCEDURE dbo.cmp_insert
  @AccountName nvarchar(255),
  @MassUnit nvarchar(255),
  @DimUnit nvarchar(255),
  @PurchaseOrderText nvarchar(max),
  @SalesInvoiceText nvarchar(max),
  @PurchaseOrderText2 nvarchar(max),
  @SalesInvoiceText2 nvarchar(max),
  @CurrencyID decimal(19,5),
  @FiscalYear datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- The company row also carries the document number counters, all starting at 0.
  INSERT dbo.cmp_dt (AccountName, MassUnit, DimUnit, POText, InvText, POText2, InvText2, CurrencyID, FiscalYear, DateRaised, LastUpdated,
    oeCount, oePrefix, oeSuffix, oeSize, shCount, shPrefix, shSuffix, shSize, soCount, soPrefix, soSuffix, soSize,
    invCount, invPrefix, invSuffix, invSize, qCount, qPrefix, qSuffix, qSize, qCountP, qPrefixP, qSuffixP, qSizeP,
    ltCount, ltPrefix, ltSuffix, ltSize, drCount, drPrefix, drSuffix, drSize, crCount, crPrefix, crSuffix, crSize,
    serCount, serPrefix, serSuffix, serSize, InvoiceShip, InvoiceRec, BalBrackets, OrderPolicy, RecordZeroTax, ImageDatabase, ValMethodID)
  VALUES (@AccountName, @MassUnit, @DimUnit, @PurchaseOrderText, @SalesInvoiceText, @PurchaseOrderText2, @SalesInvoiceText2, @CurrencyID, @FiscalYear, getdate(), getdate(),
    0, 'SO', '', 6, 0, 'SH', '', 6, 0, 'PO', '', 6,
    0, 'INV', '', 6, 0, 'Q', '', 6, 0, 'QP', '', 6,
    0, 'LT', '', 6, 0, 'DR', '', 6, 0, 'CR', '', 6,
    0, 'SN', '', 6, 0, 0, 0, 0, 0, 0, 1)
  DECLARE @AccountID int = SCOPE_IDENTITY()
  UPDATE dbo.cmp_cur SET AccountID = @AccountID WHERE CurrencyID = @CurrencyID
  SELECT @AccountID
END
GO

CREATE PROCEDURE dbo.cmp_update
  @AccountID int,
  @AccountName nvarchar(255),
  @RegistrationNo nvarchar(255),
  @VatNo nvarchar(255),
  @FiscalYear datetime2(2),
  @ValMethodID int,
  @CatalogImagePath nvarchar(255),
  @Website nvarchar(255),
  @massUnit nvarchar(255),
  @InvoiceShip bit,
  @InvoiceRec bit,
  @BalBrackets int,
  @DimUnit nvarchar(255),
  @OrderPolicy int,
  @RecordZeroTax bit,
  @ImageDatabase bit
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.cmp_dt SET AccountName = @AccountName, RegistrationNo = @RegistrationNo, VatNo = @VatNo, FiscalYear = @FiscalYear,
    ValMethodID = @ValMethodID, ImagePath = @CatalogImagePath, Website = @Website, MassUnit = @massUnit, InvoiceShip = @InvoiceShip,
    InvoiceRec = @InvoiceRec, BalBrackets = @BalBrackets, DimUnit = @DimUnit, OrderPolicy = @OrderPolicy,
    RecordZeroTax = @RecordZeroTax, ImageDatabase = @ImageDatabase, LastUpdated = getdate()
  WHERE AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.cp_act_sum
  @ShippingWindow int,
  @todayFrom datetime2(2),
  @yesterdayFrom datetime2(2),
  @yesterdayTill datetime2(2),
  @LocTypeID tinyint
AS
BEGIN
  SET NOCOUNT ON
  -- Home page counts: stock below its re-order level, sales lines due, shipments and receipts
  -- today and yesterday, open purchase and production orders, new sales lines and pick lines.
  DECLARE @todayTill datetime2(2) = dateadd(second, -1, dateadd(day, 1, @todayFrom))
  SELECT
    (SELECT count(*) FROM dbo.inv_in i WHERE i.BuildBuy = 1 AND i.ReOrderLevel > 0 AND i.ReOrderLevel > isnull((SELECT sum(s.LocStock) FROM dbo.inv_sf s WHERE s.ItemNumber = i.ItemNumber AND s.LocationTypeID = @LocTypeID), 0)) AS MinStockReOrderBuy,
    (SELECT count(*) FROM dbo.inv_in i WHERE i.BuildBuy = 0 AND i.ReOrderLevel > 0 AND i.ReOrderLevel > isnull((SELECT sum(s.LocStock) FROM dbo.inv_sf s WHERE s.ItemNumber = i.ItemNumber AND s.LocationTypeID = @LocTypeID), 0)) AS MinStockReOrderBuild,
    (SELECT count(*) FROM dbo.oe_lns WHERE DateReq < @todayFrom) AS ShippingLate,
    (SELECT count(*) FROM dbo.oe_lns WHERE DateReq BETWEEN @todayFrom AND dateadd(day, @ShippingWindow, @todayTill)) AS ShippingNext,
    (SELECT count(*) FROM dbo.ar_oe_sh WHERE DateRaised BETWEEN @todayFrom AND @todayTill) AS ShippingConsignmentsToday,
    (SELECT count(*) FROM dbo.ar_oe_sh WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill) AS ShippingConsignmentsYesterday
  SELECT
    (SELECT count(*) FROM dbo.pro_cur WHERE BuildBuy = 1 AND isnull(OrderLoaded, 0) = 0) AS buyNotPrinted,
    (SELECT count(*) FROM dbo.pro_cur WHERE BuildBuy = 1 AND OrderLoaded = 1) AS buyPrinted,
    (SELECT count(*) FROM dbo.pro_cur WHERE BuildBuy = 0 AND isnull(OrderLoaded, 0) = 0) AS BuildNotPrinted,
    (SELECT count(*) FROM dbo.pro_cur WHERE BuildBuy = 0 AND OrderLoaded = 1) AS BuildPrinted,
    (SELECT count(*) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @todayFrom AND @todayTill) AS ReceivedToday,
    (SELECT count(*) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @yesterdayFrom AND @yesterdayTill) AS ReceivedYesterday,
    (SELECT count(*) FROM dbo.oe_lns WHERE DateRaised BETWEEN @todayFrom AND @todayTill)
      - (SELECT count(*) FROM dbo.ar_oe_lns WHERE DispDate BETWEEN @todayFrom AND @todayTill) AS BackLogGr
  SELECT
    (SELECT count(*) FROM dbo.oe_lns WHERE DateRaised BETWEEN @todayFrom AND @todayTill)
      + (SELECT count(*) FROM dbo.ar_oe_lns WHERE DateRaised BETWEEN @todayFrom AND @todayTill) AS NewSalesOrdersTodayCount,
    (SELECT count(*) FROM dbo.oe_lns WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill)
      + (SELECT count(*) FROM dbo.ar_oe_lns WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill) AS NewSalesOrdersYesterdayCount,
    (SELECT count(*) FROM dbo.sh_pk WHERE StatusID = 35) AS ShippingPickLines
END
GO

CREATE PROCEDURE dbo.cp_details
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- The company record the settings and the company screen read, with its currency symbol. A
  -- database holds one company: 0 (the AccountID of a machine or user that never loaded it)
  -- answers that one. A bar width never set is the program's default, 0.01.
  SELECT d.AccountID, d.AccountName, RegistrationNo, VatNo, FiscalYear, ValMethodID, ImagePath AS CatalogImagePath, Website AS WebSite,
    MassUnit AS massUnit, DimUnit AS dimensionUnit, isnull(InvoiceShip, 0) AS InvoiceShip, isnull(InvoiceRec, 0) AS InvoiceRec,
    isnull(BalBrackets, 0) AS BalBrackets, isnull(OrderPolicy, 0) AS OrderPolicy, isnull(RecordZeroTax, 0) AS RecordZeroTax,
    isnull(ImageDatabase, 0) AS ImageDatabase, d.CurrencyID, QuoText1 AS QuotationText1, InvText AS SalesInvoiceText,
    InvText2 AS SalesInvoiceText2, POText AS PurchaseOrderText, POText2 AS PurchaseOrderText2, CatalogText AS CatalogShippingText,
    Logo, isnull(defBarcode, '') AS defBarcode, isnull(defBarWidth, 0.01) AS defBarWidth, d.DateRaised, d.LastUpdated,
    isnull(cur.CurrencySymbol, '') AS CurrencySymbol, isnull(mailSMTPAlways, 0) AS SMTPAlways
  FROM dbo.cmp_dt d LEFT JOIN dbo.cmp_cur cur ON d.CurrencyID = cur.CurrencyID
  WHERE d.AccountID = CASE WHEN @AccountID = 0 THEN (SELECT min(AccountID) FROM dbo.cmp_dt) ELSE @AccountID END
END
GO

CREATE PROCEDURE dbo.cp_text_update
  @AccountID int,
  @QuoText1 nvarchar(max),
  @InvText nvarchar(max),
  @InvText2 nvarchar(max),
  @POText nvarchar(max),
  @POText2 nvarchar(max),
  @CatalogText nvarchar(max)
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.cmp_dt SET QuoText1 = @QuoText1, InvText = @InvText, InvText2 = @InvText2, POText = @POText, POText2 = @POText2,
    CatalogText = @CatalogText, LastUpdated = getdate()
  WHERE AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.cu_act_sales
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Shipments per customer in the period, with the net value of the lines shipped.
  SELECT sh.AccountID AS AccountNo, isnull(cu.AccountName, '') AS [Name], count(*) AS Shipments, sum(sh.Lines) AS Lines,
    isnull(sum(sh.Charges), 0) AS Charges,
    isnull((SELECT sum(l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))) FROM dbo.ar_oe_lns l JOIN dbo.ar_oe_sh s2 ON l.IssueID = s2.RecordID
      WHERE s2.AccountID = sh.AccountID AND s2.DateRaised BETWEEN @fromDate AND @tillDate), 0) AS Net
  FROM dbo.ar_oe_sh sh LEFT JOIN dbo.sl_acc cu ON sh.AccountID = cu.AccountID
  WHERE sh.DateRaised BETWEEN @fromDate AND @tillDate
  GROUP BY sh.AccountID, cu.AccountName ORDER BY sh.AccountID
END
GO

CREATE PROCEDURE dbo.cu_act_sum
  @WeekStart datetime2(2),
  @MonthStart datetime2(2),
  @YearStart datetime2(2),
  @YearEnd datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Customer dashboard: shipments and invoiced values this week, month and year to date.
  SELECT
    (SELECT count(*) FROM dbo.ar_oe_sh WHERE DateRaised BETWEEN @WeekStart AND @YearEnd) AS ShipmentsWeek,
    (SELECT count(*) FROM dbo.ar_oe_sh WHERE DateRaised BETWEEN @MonthStart AND @YearEnd) AS ShipmentsMonth,
    (SELECT count(*) FROM dbo.ar_oe_sh WHERE DateRaised BETWEEN @YearStart AND @YearEnd) AS ShipmentsYear,
    isnull((SELECT sum(Net) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @WeekStart AND @YearEnd), 0) AS InvoicedWeek,
    isnull((SELECT sum(Net) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @MonthStart AND @YearEnd), 0) AS InvoicedMonth,
    isnull((SELECT sum(Net) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @YearStart AND @YearEnd), 0) AS InvoicedYear,
    (SELECT count(*) FROM dbo.sl_acc WHERE DateRaised BETWEEN @YearStart AND @YearEnd) AS NewCustomers
END
GO

CREATE PROCEDURE dbo.cu_attributes_load
  @Count bit
AS
BEGIN
  SET NOCOUNT ON
  -- Price types, statuses and regions for the customer screens; @Count adds how many customers use each (Count).
  SELECT TypeID, TypeName AS [Type], CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.sl_acc a WHERE a.TypeID = t.TypeID) ELSE 0 END AS [Count]
  FROM dbo.inv_sp_ty t ORDER BY TypeName
  SELECT convert(int, StatusID) AS StatusID, StatusName AS [Status], CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.sl_acc a WHERE a.StatusID = s.StatusID) ELSE 0 END AS [Count]
  FROM dbo.pro_st s WHERE s.Display = 1 ORDER BY StatusID
  SELECT RegionID, Region, CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.sl_acc a WHERE a.RegionID = r.RegionID) ELSE 0 END AS [Count]
  FROM dbo.cu_rg r ORDER BY Region
END
GO

CREATE PROCEDURE dbo.cu_details_update
  @AccountID int,
  @AccountName nvarchar(255),
  @PriceTypeID int,
  @StatusID tinyint,
  @RegionID int,
  @CreditLimit decimal(19,5),
  @ShipMethodID int,
  @TaxNo nvarchar(255),
  @LocCodeID int,
  @Discount decimal(19,5),
  @Website nvarchar(255),
  @IsActive bit
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.sl_acc SET AccountName = @AccountName, TypeID = @PriceTypeID, StatusID = @StatusID, RegionID = @RegionID,
    CreditLimit = @CreditLimit, ShipMethodID = @ShipMethodID, TaxNo = @TaxNo, LocCodeID = @LocCodeID, Discount = @Discount,
    Website = @Website, IsActive = @IsActive, LastUpdated = getdate()
  WHERE AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.cu_newcontr_test
  @ContractNo nvarchar(255),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- The contract lines already held under this contract number for the account, with the item
  -- description and unit multiple the order import copies from them.
  SELECT c.TransactionID, c.AccountID, c.ContractNo, c.ItemNumber, isnull(i.ItemDesc, '') AS ItemDesc, c.MinQty, c.UnitPrice, isnull(c.LeadTime, 0) AS LeadTime,
    c.DefaultContract, c.uomID, isnull(u.uomMultiple, 1) AS uomMultiple
  FROM dbo.cu_con c LEFT JOIN dbo.inv_in i ON c.ItemNumber = i.ItemNumber LEFT JOIN dbo.inv_uom u ON c.uomID = u.uomID
  WHERE c.ContractNo = @ContractNo AND c.AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.cu_record_delete
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- 1: the account has a balance; 2: it has open sales lines; 99: deleted.
  IF (SELECT isnull(Balance, 0) FROM dbo.sl_acc WHERE AccountID = @AccountID) <> 0 BEGIN SELECT 1 RETURN END
  IF EXISTS (SELECT 1 FROM dbo.oe_lns WHERE AccountID = @AccountID) BEGIN SELECT 2 RETURN END
  DELETE dbo.cu_con WHERE AccountID = @AccountID
  DELETE dbo.add_adr WHERE AccountID = @AccountID AND SourceID = 3
  DELETE dbo.sl_acc WHERE AccountID = @AccountID
  SELECT 99
END
GO

CREATE PROCEDURE dbo.cu_record_insert
  @AccountName nvarchar(255),
  @TypeID int,
  @CurrencyID int,
  @StatusID tinyint,
  @RegionID int,
  @ShipMethodID int,
  @LocCodeID int,
  @CreditLimit decimal(19,5),
  @TaxNo nvarchar(255),
  @Website nvarchar(255),
  @UserName nvarchar(255),
  @Password nvarchar(255)
AS
BEGIN
  SET NOCOUNT ON
  INSERT dbo.sl_acc (AccountName, TypeID, CurrencyID, StatusID, RegionID, ShipMethodID, LocCodeID, CreditLimit, TaxNo, Website,
    UserName, aPassWord, Balance, BBalance, rBalance, Discount, IsActive, DateRaised, LastUpdated, ConversionRate)
  VALUES (@AccountName, @TypeID, @CurrencyID, @StatusID, @RegionID, @ShipMethodID, @LocCodeID, @CreditLimit, @TaxNo, @Website,
    @UserName, @Password, 0, 0, 0, 0, 1, getdate(), getdate(), (SELECT ConversionRate FROM dbo.cmp_cur WHERE CurrencyID = @CurrencyID))
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.cur_insert
  @RegionName nvarchar(255),
  @Currency nvarchar(255),
  @CurrencySymbol nvarchar(255),
  @BaseCurrency bit,
  @ConversionRate decimal(19,6)
AS
BEGIN
  SET NOCOUNT ON
  IF @BaseCurrency = 1 UPDATE dbo.cmp_cur SET BaseCurrency = 0
  INSERT dbo.cmp_cur (RegionName, Currency, CurrencySymbol, BaseCurrency, ConversionRate, LastUpdated)
  VALUES (@RegionName, @Currency, @CurrencySymbol, @BaseCurrency, CASE WHEN @BaseCurrency = 1 THEN 1 ELSE @ConversionRate END, getdate())
  DECLARE @CurrencyID int = SCOPE_IDENTITY()
  INSERT dbo.cmp_cur_lg (CurrencyID, ConversionRate, DateRaised) SELECT CurrencyID, ConversionRate, getdate() FROM dbo.cmp_cur WHERE CurrencyID = @CurrencyID
  SELECT @CurrencyID
END
GO

CREATE PROCEDURE dbo.eq_img_insert
  @RecordID int = NULL,
  @ItemImage varbinary(max) = NULL,
  @ImageID nvarchar(255),
  @EquipID int = NULL,
  @EquipImage varbinary(max) = NULL
AS
BEGIN
  SET NOCOUNT ON
  -- Stores an image: on an equipment record (@EquipID) or on an item image row (@RecordID).
  IF @EquipID IS NOT NULL
    UPDATE dbo.eq_ref SET ImageData = @EquipImage, ImageID = @ImageID, LastUpdated = getdate() WHERE RecordID = @EquipID
  ELSE
    UPDATE dbo.inv_image SET ImageData = @ItemImage, ImageID = @ImageID, LastUpdated = getdate() WHERE RecordID = @RecordID
END
GO

CREATE PROCEDURE dbo.eq_ref_insert
  @TagNo nvarchar(255),
  @TagName nvarchar(255),
  @TypeID int,
  @Location nvarchar(255),
  @InputRange nvarchar(255),
  @OutputRange nvarchar(255),
  @Manufacturer nvarchar(255),
  @Supplier nvarchar(255),
  @DateInstalled datetime2(2),
  @ElapsedHours decimal(19,5),
  @NetCost decimal(19,5)
AS
BEGIN
  SET NOCOUNT ON
  INSERT dbo.eq_ref (TagNo, TagName, TypeID, CategoryID, Location, InputRange, OutputRange, Manufacturer, Supplier, DateInstalled, ElapsedHrs, NetCost, DateRaised, LastUpdated)
  VALUES (@TagNo, @TagName, @TypeID, @TypeID, @Location, @InputRange, @OutputRange, @Manufacturer, @Supplier, @DateInstalled, @ElapsedHours, @NetCost, getdate(), getdate())
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.eq_ref_update
  @RecordID int,
  @TagNo nvarchar(255),
  @TagName nvarchar(255),
  @Manufacturer nvarchar(255),
  @Supplier nvarchar(255),
  @DateInstalled datetime2(2),
  @ElapsedHrs decimal(19,5),
  @InputRange nvarchar(255),
  @OutputRange nvarchar(255),
  @AdditionalDetails nvarchar(max),
  @EquipTypeID int,
  @Location nvarchar(255),
  @NetCost decimal(19,5)
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.eq_ref SET TagNo = @TagNo, TagName = @TagName, Manufacturer = @Manufacturer, Supplier = @Supplier, DateInstalled = @DateInstalled,
    ElapsedHrs = @ElapsedHrs, InputRange = @InputRange, OutputRange = @OutputRange, AddDetails = @AdditionalDetails, TypeID = @EquipTypeID,
    CategoryID = @EquipTypeID, Location = @Location, NetCost = @NetCost, LastUpdated = getdate()
  WHERE RecordID = @RecordID
END
GO

CREATE PROCEDURE dbo.gl_act_sum
  @todayFrom datetime2(2),
  @yesterdayFrom datetime2(2),
  @yesterdayTill datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  DECLARE @todayTill datetime2(2) = dateadd(second, -1, dateadd(day, 1, @todayFrom)), @ago30 datetime2(2) = dateadd(day, -30, @todayFrom)
  SELECT
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill), 0) AS SIJTodayVal,
    (SELECT count(*) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill) AS SIJTodayCount,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill), 0) AS SIJYesterdayVal,
    (SELECT count(*) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill) AS SIJYesterdayCount,
    isnull((SELECT sum(Remaining) FROM dbo.sj_jr_trn WHERE Remaining <> 0 AND DateRaised >= @ago30), 0) AS InvoicesAgeing30Days,
    (SELECT count(*) FROM dbo.sj_jr_trn WHERE Remaining <> 0 AND DateRaised >= @ago30) AS intInvoicesAgeing30DaysCount,
    isnull((SELECT sum(Remaining) FROM dbo.sj_jr_trn WHERE Remaining <> 0), 0) AS TotalInvoicesAgeing,
    (SELECT count(*) FROM dbo.sj_jr_trn WHERE Remaining <> 0) AS TotalInvoicesCount
  SELECT
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill), 0) AS PIJTodayVal,
    (SELECT count(*) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill) AS PIJTodayCount,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill), 0) AS PIJYesterdayVal,
    (SELECT count(*) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill) AS PIJYesterdayCount,
    isnull((SELECT sum(Remaining) FROM dbo.pj_jr_trn WHERE Remaining <> 0 AND DateRaised >= @ago30), 0) AS InvoicesAgeing30DaysPJ,
    (SELECT count(*) FROM dbo.pj_jr_trn WHERE Remaining <> 0 AND DateRaised >= @ago30) AS intInvoicesAgeing30DaysPJCount,
    isnull((SELECT sum(Remaining) FROM dbo.pj_jr_trn WHERE Remaining <> 0), 0) AS TotalInvoicesAgeingPJ,
    (SELECT count(*) FROM dbo.pj_jr_trn WHERE Remaining <> 0) AS TotalInvoicesCountPJ
  -- Bank lines: bank and credit card accounts (types 9 and 10); debits are stored negative.
  SELECT
    isnull(-sum(CASE WHEN t.Value < 0 AND t.DateRaised BETWEEN @todayFrom AND @todayTill THEN t.Value END), 0) AS bankDRToday,
    count(CASE WHEN t.Value < 0 AND t.DateRaised BETWEEN @todayFrom AND @todayTill THEN 1 END) AS bankDRTodayCount,
    isnull(-sum(CASE WHEN t.Value < 0 AND t.DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill THEN t.Value END), 0) AS bankDRYesterday,
    count(CASE WHEN t.Value < 0 AND t.DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill THEN 1 END) AS bankDRYesterdayCount,
    isnull(sum(CASE WHEN t.Value > 0 AND t.DateRaised BETWEEN @todayFrom AND @todayTill THEN t.Value END), 0) AS bankCRToday,
    count(CASE WHEN t.Value > 0 AND t.DateRaised BETWEEN @todayFrom AND @todayTill THEN 1 END) AS bankCRTodayCount,
    isnull(sum(CASE WHEN t.Value > 0 AND t.DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill THEN t.Value END), 0) AS bankCRYesterday,
    count(CASE WHEN t.Value > 0 AND t.DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill THEN 1 END) AS bankCRYesterdayCount
  FROM dbo.gl_acc_trn t JOIN dbo.gl_acc g ON t.AccountID = g.AccountID
  WHERE g.AccountTypeID BETWEEN 9 AND 10
    AND t.DateRaised BETWEEN @yesterdayFrom AND @todayTill
  SELECT
    (SELECT count(*) FROM dbo.sj_jr_trn WHERE isnull(Posted, 0) = 0) AS SJToPost,
    (SELECT count(*) FROM dbo.sj_rj_trn WHERE isnull(Posted, 0) = 0) AS SJRJToPost,
    (SELECT count(*) FROM dbo.pj_jr_trn WHERE isnull(Posted, 0) = 0) AS PJToPost,
    (SELECT count(*) FROM dbo.pj_rj_trn WHERE isnull(Posted, 0) = 0) AS PJRJToPost,
    (SELECT count(*) FROM dbo.oe_pos_trn WHERE isnull(Posted, 0) = 0) AS ToPostPrePayments
END
GO

CREATE PROCEDURE dbo.gl_attributes_load
AS
BEGIN
  SET NOCOUNT ON
  SELECT TypeID, TypeDesc, TypeDesc AS [Description], LowerLimit, UpperLimit FROM dbo.gl_types ORDER BY TypeID
  -- Types above 15 are the user's own (bank transaction types) and may be deleted.
  -- AccountNo is the bank account a payment type posts to (the prepayment defaults page edits it).
  SELECT CodeID, Code, CodeName, AccountID AS AccountNo, convert(bit, CASE WHEN CodeID > 15 THEN 1 ELSE 0 END) AS CanDelete
  FROM dbo.gl_trn_types ORDER BY CodeID
END
GO

CREATE PROCEDURE dbo.gl_cjr_load
  @AccountID int,
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- A bank account's cash journal with the running balance; Matched marks reconciled lines. The
  -- reconciliation screen adds PaidIn, PaidOut and Balance (text) at ordinals 5 to 7 itself, and
  -- writes '' into Jr.
  DECLARE @opening decimal(19,5) = isnull((SELECT sum(Value) FROM dbo.gl_acc_trn WHERE AccountID = @AccountID AND DateRaised < @fromDate), 0)
  SELECT t.DateRaised AS [Date], isnull(ty.Code, '') AS [Type], isnull(ty.CodeName, '') AS [Description], isnull(t.Reference, '') AS Narrative,
    convert(nvarchar(20), isnull(t.JournalNo, 0)) AS Jr,
    @opening + sum(t.Value) OVER (ORDER BY t.DateRaised, t.TransactionID ROWS UNBOUNDED PRECEDING) AS BalanceValue,
    convert(bit, isnull(t.Rec, 0)) AS Matched, t.Value, t.TransactionID
  FROM dbo.gl_acc_trn t LEFT JOIN dbo.gl_trn_types ty ON t.TrnTypeID = ty.CodeID
  WHERE t.AccountID = @AccountID AND t.DateRaised BETWEEN @fromDate AND @tillDate
  ORDER BY t.DateRaised, t.TransactionID
END
GO

CREATE PROCEDURE dbo.gl_jr_postupdate
  @LedgerRecordID int,
  @JournalNo int,
  @jrn varchar(255),
  @TransactionID int
AS
BEGIN
  SET NOCOUNT ON
  -- Marks one journal row posted under @JournalNo; @jrn names the journal (sj, pj, cn, dn).
  IF @jrn = 'sj' UPDATE dbo.sj_jr_trn SET Posted = 1, JournalNo = @JournalNo, LedgerRecordID = isnull(@LedgerRecordID, LedgerRecordID) WHERE TransactionID = @TransactionID
  ELSE IF @jrn = 'pj' UPDATE dbo.pj_jr_trn SET Posted = 1, JournalNo = @JournalNo, LedgerRecordID = isnull(@LedgerRecordID, LedgerRecordID) WHERE TransactionID = @TransactionID
  ELSE IF @jrn = 'cn' UPDATE dbo.sj_rj_trn SET Posted = 1, JournalNo = @JournalNo, LedgerRecordID = isnull(@LedgerRecordID, LedgerRecordID) WHERE TransactionID = @TransactionID
  ELSE IF @jrn = 'dn' UPDATE dbo.pj_rj_trn SET Posted = 1, JournalNo = @JournalNo, LedgerRecordID = isnull(@LedgerRecordID, LedgerRecordID) WHERE TransactionID = @TransactionID
  ELSE RAISERROR('Unknown journal %s', 16, 1, @jrn)
END
GO

CREATE PROCEDURE dbo.gl_ledgerLog_load
  @AccountID int,
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- A general ledger account's lines in the period with the running balance (debits are stored
  -- negative): Debit, Credit and Balance as the text the account log shows, D or C after the
  -- balance. Then the account with its opening balance.
  DECLARE @opening decimal(19,5) = isnull((SELECT sum(Value) FROM dbo.gl_acc_trn WHERE AccountID = @AccountID AND DateRaised < @fromDate), 0)
  SELECT x.[Date], x.[Type], x.[Description], x.Narrative, x.Jr, x.Debit, x.Credit,
    convert(nvarchar(30), convert(decimal(19,2), abs(x.BalanceValue))) + CASE WHEN x.BalanceValue < 0 THEN ' D' WHEN x.BalanceValue > 0 THEN ' C' ELSE '' END AS Balance,
    x.BalanceValue, x.Value, x.Ledger, x.LedgerAccID, x.Posted, x.TransactionID
  FROM (SELECT t.DateRaised AS [Date], isnull(ty.Code, '') AS [Type], isnull(ty.CodeName, '') AS [Description], isnull(t.Reference, '') AS Narrative,
      convert(nvarchar(20), isnull(t.JournalNo, 0)) AS Jr,
      CASE WHEN t.Value < 0 THEN convert(nvarchar(30), convert(decimal(19,2), -t.Value)) ELSE '' END AS Debit,
      CASE WHEN t.Value > 0 THEN convert(nvarchar(30), convert(decimal(19,2), t.Value)) ELSE '' END AS Credit,
      @opening + sum(t.Value) OVER (ORDER BY t.DateRaised, t.TransactionID ROWS UNBOUNDED PRECEDING) AS BalanceValue,
      t.Value, t.Ledger, t.LedgerAccID, t.Posted, t.TransactionID
    FROM dbo.gl_acc_trn t LEFT JOIN dbo.gl_trn_types ty ON t.TrnTypeID = ty.CodeID
    WHERE t.AccountID = @AccountID AND t.DateRaised BETWEEN @fromDate AND @tillDate) x
  ORDER BY x.[Date], x.TransactionID
  SELECT AccountID AS AccountNo, AccountName AS [Name], Balance AS BalanceValue, @opening AS OpeningBalance
  FROM dbo.gl_acc WHERE AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.gl_post_insert
  @AccountID int,
  @Amount decimal(19,5),
  @DebitCredit varchar(255),
  @JournalNo int,
  @Reference nvarchar(255),
  @DatePosted datetime2(2),
  @Ledger int,
  @LedgerAccID int,
  @Posted bit,
  @TrnTypeID int
AS
BEGIN
  SET NOCOUNT ON
  -- One general ledger line: debits negative, credits positive (as the screens and reports read them). @Ledger and @LedgerAccID name the
  -- sub-ledger account behind it; an unposted line waits for the journal to be posted.
  -- Balance is the account's running balance in date order (DateRaised, then TransactionID), over every line as the account log and the
  -- cash journal sum them; the brought-forward figure reads it. A line dated before lines already held moves their Balance by its Value.
  DECLARE @Value decimal(19,5) = CASE WHEN @DebitCredit = 'Debit' THEN -@Amount ELSE @Amount END
  DECLARE @Balance decimal(19,5) = @Value + isnull((SELECT TOP 1 Balance FROM dbo.gl_acc_trn WHERE AccountID = @AccountID AND DateRaised <= @DatePosted
    ORDER BY DateRaised DESC, TransactionID DESC), 0)
  UPDATE dbo.gl_acc_trn SET Balance = Balance + @Value WHERE AccountID = @AccountID AND DateRaised > @DatePosted
  INSERT dbo.gl_acc_trn (AccountID, Value, JournalNo, Reference, DateRaised, Ledger, LedgerAccID, Posted, TrnTypeID, Rec, Balance)
  VALUES (@AccountID, @Value, @JournalNo, @Reference, @DatePosted, @Ledger, @LedgerAccID, @Posted, @TrnTypeID, 0, @Balance)
  DECLARE @TransactionID int = SCOPE_IDENTITY()
  IF @Posted = 1 UPDATE dbo.gl_acc SET Balance = isnull(Balance, 0) + @Value, LastUpdated = getdate() WHERE AccountID = @AccountID
  SELECT @TransactionID
END
GO

CREATE PROCEDURE dbo.gl_rpt_bal
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  SELECT g.AccountID AS AccountNo, g.AccountName AS [Name], g.AccountTypeID, isnull(g.Balance, 0) AS BalanceValue,
    isnull(-(SELECT sum(Value) FROM dbo.gl_acc_trn WHERE AccountID = g.AccountID AND Value < 0), 0) AS Debits,
    isnull((SELECT sum(Value) FROM dbo.gl_acc_trn WHERE AccountID = g.AccountID AND Value > 0), 0) AS Credits
  FROM dbo.gl_acc g WHERE g.AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.gl_rpt_balsh_load
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Balance sheet at @tillDate in the statement layout the screen draws: assets in Debit,
  -- liabilities and capital in Credit (balances are stored with debits negative), headings H1, the
  -- closing stock and work in progress at average cost (CS, WIPSTOCK, editable), the totals the
  -- screen adjusts when they are edited (CATOTAL, WORKINGCAPITAL, WORKINGCAPITAL2, NETASSETS) and
  -- the capital total (TOTALS) last, which takes in the profit not yet closed from the profit and
  -- loss accounts (types 1 to 4) with the closing stock. Heading and total rows have no AccountID
  -- and AccountTypeID -1.
  DECLARE @r TABLE (RowNo int IDENTITY(1,1), Category nvarchar(100), AccountID nvarchar(20), Account nvarchar(100), Debit nvarchar(50),
    Credit nvarchar(50), BalanceValue decimal(19,5), ClosingBalance decimal(19,5), AccountTypeID int, Tag nvarchar(20))
  DECLARE @b TABLE (AccountID int, AccountName nvarchar(100), AccountTypeID int, Bal decimal(19,5))
  INSERT @b (AccountID, AccountName, AccountTypeID, Bal)
  SELECT g.AccountID, g.AccountName, g.AccountTypeID, isnull(sum(t.Value), 0)
  FROM dbo.gl_acc g LEFT JOIN dbo.gl_acc_trn t ON t.AccountID = g.AccountID AND t.DateRaised <= @tillDate
  GROUP BY g.AccountID, g.AccountName, g.AccountTypeID
  DECLARE @stock decimal(19,5) = isnull((SELECT sum(f.LocStock * isnull(i.AvgVal, 0)) FROM dbo.inv_sf f JOIN dbo.inv_in i ON f.ItemNumber = i.ItemNumber), 0)
  DECLARE @fixed decimal(19,5) = isnull((SELECT -sum(Bal) FROM @b WHERE AccountTypeID = 5), 0)
  DECLARE @current decimal(19,5) = isnull((SELECT -sum(Bal) FROM @b WHERE AccountTypeID IN (6, 9)), 0) + @stock
  DECLARE @liabilities decimal(19,5) = isnull((SELECT sum(Bal) FROM @b WHERE AccountTypeID IN (7, 10)), 0)
  DECLARE @profit decimal(19,5) = isnull((SELECT sum(Bal) FROM @b WHERE AccountTypeID BETWEEN 1 AND 4), 0) + @stock
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  VALUES (N'Fixed Assets', '', '', '', '', 0, 0, -1, 'H1')
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  SELECT AccountName, convert(nvarchar(20), AccountID), AccountName, convert(nvarchar(50), -Bal), '', Bal, Bal, AccountTypeID, ''
  FROM @b WHERE AccountTypeID = 5 ORDER BY AccountID
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  VALUES (N'Current Assets', '', '', '', '', 0, 0, -1, 'H1')
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  SELECT AccountName, convert(nvarchar(20), AccountID), AccountName, convert(nvarchar(50), -Bal), '', Bal, Bal, AccountTypeID, ''
  FROM @b WHERE AccountTypeID IN (6, 9) ORDER BY AccountID
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  VALUES (N'Closing Stock', '', '', convert(nvarchar(50), @stock), '', -@stock, -@stock, -1, 'CS'),
    (N'Closing Work in Progress', '', '', convert(nvarchar(50), convert(decimal(19,5), 0)), '', 0, 0, -1, 'WIPSTOCK'),
    (N'Total Current Assets', '', '', convert(nvarchar(50), @current), '', -@current, -@current, -1, 'CATOTAL'),
    (N'Current Liabilities', '', '', '', '', 0, 0, -1, 'H1')
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  SELECT AccountName, convert(nvarchar(20), AccountID), AccountName, '', convert(nvarchar(50), Bal), Bal, Bal, AccountTypeID, ''
  FROM @b WHERE AccountTypeID IN (7, 10) ORDER BY AccountID
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  VALUES (N'Working Capital', '', '', convert(nvarchar(50), @current - @liabilities), '', 0, 0, -1, 'WORKINGCAPITAL'),
    (N'Fixed Assets and Working Capital', '', '', convert(nvarchar(50), @fixed + @current - @liabilities), '', 0, 0, -1, 'WORKINGCAPITAL2'),
    (N'Net Assets', '', '', convert(nvarchar(50), @fixed + @current - @liabilities), '', 0, 0, -1, 'NETASSETS'),
    (N'Capital and Reserves', '', '', '', '', 0, 0, -1, 'H1')
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  SELECT AccountName, convert(nvarchar(20), AccountID), AccountName, '', convert(nvarchar(50), Bal), Bal, Bal, AccountTypeID, ''
  FROM @b WHERE AccountTypeID = 8 ORDER BY AccountID
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  VALUES (N'Profit for the Period', '', '', '', convert(nvarchar(50), @profit), @profit, @profit, -1, ''),
    (N'Total Capital and Reserves', '', '', '', convert(nvarchar(50), isnull((SELECT sum(Bal) FROM @b WHERE AccountTypeID = 8), 0) + @profit), 0, 0, -1, 'TOTALS')
  SELECT Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag FROM @r ORDER BY RowNo
END
GO

CREATE PROCEDURE dbo.gl_rpt_bd
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Bad debts written off in the period, customers then suppliers.
  SELECT b.DateRaised AS [Date], b.AccountID AS AccountNo, isnull(c.AccountName, '') AS [Name], b.InvoiceID, t.InvoiceNo, b.ClosedValue AS BadDebt, b.ODays AS [Days], b.JournalNo
  FROM dbo.gl_bd_lg b LEFT JOIN dbo.sl_acc c ON b.AccountID = c.AccountID LEFT JOIN dbo.sj_jr_trn t ON b.InvoiceID = t.TransactionID
  WHERE b.Ledger = 3 AND b.DateRaised BETWEEN @fromDate AND @tillDate ORDER BY b.DateRaised
  SELECT b.DateRaised AS [Date], b.AccountID AS AccountNo, isnull(c.AccountName, '') AS [Name], b.InvoiceID, t.InvoiceNo, b.ClosedValue AS BadDebt, b.ODays AS [Days], b.JournalNo
  FROM dbo.gl_bd_lg b LEFT JOIN dbo.pl_acc c ON b.AccountID = c.AccountID LEFT JOIN dbo.pj_jr_trn t ON b.InvoiceID = t.TransactionID
  WHERE b.Ledger = 2 AND b.DateRaised BETWEEN @fromDate AND @tillDate ORDER BY b.DateRaised
END
GO

CREATE PROCEDURE dbo.gl_rpt_gl_load
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @TypeID int
AS
BEGIN
  SET NOCOUNT ON
  -- The accounts of one type (0 all, 910 bank and credit card, types 9 and 10) with their debits
  -- and credits in the period (debits are stored negative) and their balance at @tillDate;
  -- Balance is left for the screens to fill with the formatted balance.
  SELECT g.AccountID AS [No], g.AccountID AS AccountNo, g.AccountName AS Account, g.AccountTypeID AS TypeID, ty.TypeDesc,
    isnull(-sum(CASE WHEN t.Value < 0 AND t.DateRaised >= @fromDate THEN t.Value END), 0) AS Debits,
    isnull(sum(CASE WHEN t.Value > 0 AND t.DateRaised >= @fromDate THEN t.Value END), 0) AS Credits,
    isnull(sum(t.Value), 0) AS BalanceValue, convert(nvarchar(50), '') AS Balance
  FROM dbo.gl_acc g LEFT JOIN dbo.gl_types ty ON g.AccountTypeID = ty.TypeID
    LEFT JOIN dbo.gl_acc_trn t ON t.AccountID = g.AccountID AND t.DateRaised <= @tillDate
  WHERE @TypeID = 0 OR g.AccountTypeID = @TypeID OR (@TypeID = 910 AND g.AccountTypeID IN (9, 10))
  GROUP BY g.AccountID, g.AccountName, g.AccountTypeID, ty.TypeDesc ORDER BY g.AccountID
END
GO

CREATE PROCEDURE dbo.gl_rpt_prls_load
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Profit and loss as of @tillDate in the statement layout the screen draws and posts from: one
  -- row per account of types 1 to 4 with its ClosingBalance at @tillDate (debits negative,
  -- credits positive; summed to @tillDate as the balance sheet sums its profit for the period)
  -- shown in Debit or Credit, and headings and totals tagged H1, DP and DPCR (direct costs, debit
  -- and credit), CS and WIPSTOCK (closing stock and work in progress, at average cost, editable),
  -- COS (direct costs less closing stock, in Debit), GP and NP (gross and net profit, in Credit,
  -- negative for a loss). Heading and total rows have no AccountID and AccountTypeID -1.
  DECLARE @r TABLE (RowNo int IDENTITY(1,1), Category nvarchar(100), AccountID nvarchar(20), Account nvarchar(100), Debit nvarchar(50),
    Credit nvarchar(50), BalanceValue decimal(19,5), ClosingBalance decimal(19,5), AccountTypeID int, Tag nvarchar(20))
  DECLARE @b TABLE (AccountID int, AccountName nvarchar(100), AccountTypeID int, TypeDesc nvarchar(100), Bal decimal(19,5))
  INSERT @b (AccountID, AccountName, AccountTypeID, TypeDesc, Bal)
  SELECT g.AccountID, g.AccountName, g.AccountTypeID, ty.TypeDesc, isnull(sum(t.Value), 0)
  FROM dbo.gl_acc g JOIN dbo.gl_types ty ON g.AccountTypeID = ty.TypeID
    LEFT JOIN dbo.gl_acc_trn t ON t.AccountID = g.AccountID AND t.DateRaised <= @tillDate
  WHERE g.AccountTypeID BETWEEN 1 AND 4
  GROUP BY g.AccountID, g.AccountName, g.AccountTypeID, ty.TypeDesc
  DECLARE @stock decimal(19,5) = isnull((SELECT sum(f.LocStock * isnull(i.AvgVal, 0)) FROM dbo.inv_sf f JOIN dbo.inv_in i ON f.ItemNumber = i.ItemNumber), 0)
  DECLARE @cos decimal(19,5) = isnull((SELECT -sum(Bal) FROM @b WHERE AccountTypeID = 3), 0) - @stock
  DECLARE @gp decimal(19,5) = isnull((SELECT sum(Bal) FROM @b WHERE AccountTypeID = 1), 0) - @cos
  DECLARE @np decimal(19,5) = @gp + isnull((SELECT sum(Bal) FROM @b WHERE AccountTypeID IN (2, 4)), 0)
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  VALUES (N'Sales', '', '', '', '', 0, 0, -1, 'H1')
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  SELECT AccountName, convert(nvarchar(20), AccountID), AccountName, CASE WHEN Bal < 0 THEN convert(nvarchar(50), -Bal) ELSE '' END,
    CASE WHEN Bal >= 0 THEN convert(nvarchar(50), Bal) ELSE '' END, Bal, Bal, AccountTypeID, ''
  FROM @b WHERE AccountTypeID = 1 ORDER BY AccountID
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  VALUES (N'Cost of Sales', '', '', '', '', 0, 0, -1, 'H1')
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  SELECT AccountName, convert(nvarchar(20), AccountID), AccountName, CASE WHEN Bal < 0 THEN convert(nvarchar(50), -Bal) ELSE '' END,
    CASE WHEN Bal >= 0 THEN convert(nvarchar(50), Bal) ELSE '' END, Bal, Bal, AccountTypeID, CASE WHEN Bal < 0 THEN 'DP' ELSE 'DPCR' END
  FROM @b WHERE AccountTypeID = 3 ORDER BY AccountID
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  VALUES (N'Closing Stock', '', '', '', convert(nvarchar(50), @stock), @stock, @stock, -1, 'CS'),
    (N'Closing Work in Progress', '', '', '', convert(nvarchar(50), convert(decimal(19,5), 0)), 0, 0, -1, 'WIPSTOCK'),
    (N'Cost of Sales', '', '', convert(nvarchar(50), @cos), '', 0, 0, -1, 'COS'),
    (N'Gross Profit', '', '', '', convert(nvarchar(50), @gp), 0, 0, -1, 'GP'),
    (N'Other Income and Overheads', '', '', '', '', 0, 0, -1, 'H1')
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  SELECT AccountName, convert(nvarchar(20), AccountID), AccountName, CASE WHEN Bal < 0 THEN convert(nvarchar(50), -Bal) ELSE '' END,
    CASE WHEN Bal >= 0 THEN convert(nvarchar(50), Bal) ELSE '' END, Bal, Bal, AccountTypeID, ''
  FROM @b WHERE AccountTypeID IN (2, 4) ORDER BY AccountTypeID, AccountID
  INSERT @r (Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag)
  VALUES (N'Net Profit', '', '', '', convert(nvarchar(50), @np), 0, 0, -1, 'NP')
  SELECT Category, AccountID, Account, Debit, Credit, BalanceValue, ClosingBalance, AccountTypeID, Tag FROM @r ORDER BY RowNo
END
GO

CREATE PROCEDURE dbo.gl_rpt_stat
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @yrStart datetime2(2),
  @AccountTypeID int
AS
BEGIN
  SET NOCOUNT ON
  -- Accounts of one type over two years: movement in the period, the same period a year before
  -- and since the start of the year (a double click opens the journal of the row's AccountID, a
  -- click on AccountNo the account).
  SELECT g.AccountID, g.AccountID AS AccountNo, g.AccountName AS Account, ty.TypeDesc,
    isnull((SELECT sum(Value) FROM dbo.gl_acc_trn t WHERE t.AccountID = g.AccountID AND t.DateRaised BETWEEN @fromDate AND @tillDate), 0) AS BalanceValue,
    isnull((SELECT sum(Value) FROM dbo.gl_acc_trn t WHERE t.AccountID = g.AccountID
      AND t.DateRaised BETWEEN dateadd(year, -1, @fromDate) AND dateadd(year, -1, @tillDate)), 0) AS PreviousYear,
    isnull((SELECT sum(Value) FROM dbo.gl_acc_trn t WHERE t.AccountID = g.AccountID AND t.DateRaised BETWEEN @yrStart AND @tillDate), 0) AS YearToDate
  FROM dbo.gl_acc g LEFT JOIN dbo.gl_types ty ON g.AccountTypeID = ty.TypeID
  WHERE g.AccountTypeID = @AccountTypeID ORDER BY g.AccountID
END
GO

CREATE PROCEDURE dbo.gl_rpt_topost
AS
BEGIN
  SET NOCOUNT ON
  -- What still waits to be posted to the general ledger, one row per journal: the primary
  -- journals (TypeID 1: sales and purchase invoices, credit notes CRN, debit notes DBN, cash
  -- sales) and the sales voucher and promotion discount journals (TypeID 2: SVCR, SPROMO);
  -- SummaryTotal is the value waiting, 0 when all is posted (for vouchers the amounts used, which
  -- the voucher posting totals, not the vouchers' face values).
  SELECT 'SALES' AS Code, 1 AS TypeID, isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.sj_jr_trn WHERE isnull(Posted, 0) = 0), 0) AS SummaryTotal
  UNION ALL SELECT 'PURCHASING', 1, isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_jr_trn WHERE isnull(Posted, 0) = 0), 0)
  UNION ALL SELECT 'CRN', 1, isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.sj_rj_trn WHERE isnull(Posted, 0) = 0), 0)
  UNION ALL SELECT 'DBN', 1, isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_rj_trn WHERE isnull(Posted, 0) = 0), 0)
  UNION ALL SELECT 'CASHSALES', 1, isnull((SELECT sum(Paid) FROM dbo.oe_pos_trn WHERE isnull(Posted, 0) = 0), 0)
  UNION ALL SELECT 'SVCR', 2, isnull((SELECT sum(Used) FROM dbo.ar_vcr_jr WHERE isnull(Posted, 0) = 0), 0)
  UNION ALL SELECT 'SPROMO', 2, isnull((SELECT sum(Value) FROM dbo.ar_discsp_jr WHERE isnull(Posted, 0) = 0), 0)
END
GO

CREATE PROCEDURE dbo.gl_rpt_trading_load
AS
BEGIN
  SET NOCOUNT ON
  -- Trading account for the financial year so far: sales and cost of sales (types 1 and 3), then gross profit.
  DECLARE @yrStart datetime2(2) = isnull((SELECT TOP 1 FiscalYear FROM dbo.cmp_dt ORDER BY AccountID), datefromparts(year(getdate()), 1, 1))
  SELECT ty.TypeID, ty.TypeDesc, -isnull(sum(t.Value), 0) AS BalanceValue
  FROM dbo.gl_types ty LEFT JOIN dbo.gl_acc g ON g.AccountTypeID = ty.TypeID
    LEFT JOIN dbo.gl_acc_trn t ON t.AccountID = g.AccountID AND t.DateRaised >= @yrStart
  WHERE ty.TypeID IN (1, 3) GROUP BY ty.TypeID, ty.TypeDesc ORDER BY ty.TypeID
  SELECT -isnull(sum(t.Value), 0) AS GrossProfit
  FROM dbo.gl_acc_trn t JOIN dbo.gl_acc g ON t.AccountID = g.AccountID
  WHERE g.AccountTypeID IN (1, 3) AND t.DateRaised >= @yrStart
END
GO

CREATE PROCEDURE dbo.gl_rpt_trb_load
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Trial balance at @tillDate, one row per account with a balance, in the layout the trial
  -- balance screen fills: the screen puts each BalanceValue (debits stored negative) into Debit or
  -- Credit and adds its own TOTALS row when none is there yet, so AccountID, Debit and Credit are
  -- text. Accounts whose balance is zero are left out.
  SELECT isnull(ty.TypeDesc, '') AS Category, convert(nvarchar(20), g.AccountID) AS AccountID, g.AccountName AS Account,
    convert(nvarchar(50), '') AS Debit, convert(nvarchar(50), '') AS Credit, isnull(sum(t.Value), 0) AS BalanceValue,
    isnull(sum(t.Value), 0) AS ClosingBalance, g.AccountTypeID, convert(nvarchar(20), '') AS Tag
  FROM dbo.gl_acc g LEFT JOIN dbo.gl_types ty ON g.AccountTypeID = ty.TypeID
    LEFT JOIN dbo.gl_acc_trn t ON t.AccountID = g.AccountID AND t.DateRaised <= @tillDate
  GROUP BY g.AccountTypeID, ty.TypeDesc, g.AccountID, g.AccountName HAVING isnull(sum(t.Value), 0) <> 0
  ORDER BY g.AccountTypeID, g.AccountID
END
GO

CREATE PROCEDURE dbo.gl_sh_load
  @IssueID int
AS
BEGIN
  SET NOCOUNT ON
  -- The sales invoice index: one row per shipment to invoice (StatusID 5, lines by RefID) and one
  -- per account, ship method and address of shipped lines with no shipment (StatusID 34). A
  -- positive @IssueID gives that shipment alone; Loaded 99 marks it invoiced.
  SELECT sh.RecordID AS RefID, sh.RefNo, sh.RefNo AS Both, sh.AccountID, isnull(cu.AccountName, '') AS AccountName, isnull(cu.LocCodeID, 0) AS LocCodeID,
    isnull(sh.AddressID, 0) AS AddressID, isnull(sh.dsAddress, 0) AS dsAddress, isnull(sh.MethodID, 0) AS ShipMethodID,
    isnull(sh.Charges, 0) AS ShipmentCharges, sh.DateRaised AS DateShipped, 5 AS StatusID,
    CASE WHEN isnull(sh.InvoiceID, 0) > 0 THEN 99 ELSE 0 END AS Loaded
  FROM dbo.ar_oe_sh sh LEFT JOIN dbo.sl_acc cu ON sh.AccountID = cu.AccountID
  WHERE (@IssueID > 0 AND sh.RecordID = @IssueID) OR (@IssueID <= 0 AND isnull(sh.InvoiceID, 0) = 0)
  UNION ALL
  SELECT 0, convert(nvarchar(50), min(l.SalesOrder)), convert(nvarchar(50), min(l.SalesOrder)), l.AccountID, isnull(min(cu.AccountName), ''), isnull(min(cu.LocCodeID), 0),
    isnull(l.AddressID, 0), convert(bit, 0), isnull(l.DispMethodID, 0), 0, max(isnull(l.DateShipped, l.DispDate)), 34, 0
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.sl_acc cu ON l.AccountID = cu.AccountID
  WHERE @IssueID <= 0 AND l.StatusID = 34 AND isnull(l.InvoiceID, 0) = 0
  GROUP BY l.AccountID, l.AddressID, l.DispMethodID
  ORDER BY DateShipped
END
GO

CREATE PROCEDURE dbo.int_add_jobno
  @WorkOrderID int,
  @JobNo nvarchar(255),
  @ItemNumber varchar(50),
  @ParentItem nvarchar(255),
  @ParentJobNoID int,
  @AssyQty int,
  @DateReq datetime2(2),
  @OrderSourceID int,
  @CustomerID int,
  @reserveLine tinyint,
  @SAQ int,
  @JobNoID int = NULL OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  -- Opens a purchase or production job for @SAQ of an item. @JobNoID 0 takes a new ID from
  -- pro_id; a given ID is kept (a sales line's WorkOrderID). A build item also opens a job for
  -- each component of its bill of materials (source 200), each exploded in turn. The job's ID
  -- comes back in @JobNoID. bomKey is the top job of the tree and bomDepth the level below it.
  -- UnitPrice is per base unit in base currency, as the purchase screens
  -- read it: the contract's price per its unit (uomMultiple base units) in the supplier's
  -- currency (ConversionRate), or the item's average value. A new job is not drop-shipped and has
  -- no delivery address or ship method yet (0), as the job's purchasing details read them.
  IF isnull(@JobNoID, 0) = 0 BEGIN
    INSERT dbo.pro_id (DateRaised) VALUES (getdate())
    SET @JobNoID = SCOPE_IDENTITY()
  END
  INSERT dbo.pro_cur (JobNoID, WorkOrderID, JobNo, ItemNumber, ParentItem, ParentJobNoID, AssyQty, DateReq, OrderSourceID, CustomerID,
    reservLine, OrderQty, OrQty, ArQty, RQty, RInvQty, BuildBuy, StatusID, DateRaised, UnitPrice, SupplierID, AccountID, ContractNo,
    uomID, uomMultiple, ConversionRate, OrderLoaded, StockOrderX, OrphanOrder, bomKey, bomDepth, dsLine, AddressID, ShipMethodID)
  SELECT @JobNoID, @WorkOrderID, @JobNo, i.ItemNumber, @ParentItem, @ParentJobNoID, @AssyQty, @DateReq, @OrderSourceID, @CustomerID,
    CASE WHEN @reserveLine > 0 THEN 1 ELSE 0 END, @SAQ, @SAQ, 0, 0, 0, i.BuildBuy, 1, getdate(),
    isnull(c.UnitPrice / isnull(nullif(u.uomMultiple, 0), 1) / isnull(nullif(cur.ConversionRate, 0), 1), isnull(i.AvgVal, 0)),
    isnull(c.AccountID, 0), isnull(c.AccountID, 0), c.ContractNo, isnull(c.uomID, i.uomID), isnull(nullif(u.uomMultiple, 0), 1),
    isnull(nullif(cur.ConversionRate, 0), 1), 0, 0, 0,
    isnull((SELECT p.bomKey FROM dbo.pro_cur p WHERE p.JobNoID = @ParentJobNoID), @JobNoID), isnull((SELECT p.bomDepth + 1 FROM dbo.pro_cur p WHERE p.JobNoID = @ParentJobNoID), 0), 0, 0, 0
  FROM dbo.inv_in i
    OUTER APPLY (SELECT TOP 1 s.AccountID, s.UnitPrice, s.ContractNo, s.uomID FROM dbo.su_con s WHERE s.ItemNumber = i.ItemNumber ORDER BY s.DefaultContract DESC, s.UnitPrice) c
    LEFT JOIN dbo.inv_uom u ON u.uomID = isnull(c.uomID, i.uomID) LEFT JOIN dbo.pl_acc a ON a.AccountID = c.AccountID
    LEFT JOIN dbo.cmp_cur cur ON cur.CurrencyID = a.CurrencyID
  WHERE i.ItemNumber = @ItemNumber
  IF @@ROWCOUNT = 0 BEGIN RAISERROR('Unknown item %s', 16, 1, @ItemNumber) RETURN END
  IF (SELECT BuildBuy FROM dbo.inv_in WHERE ItemNumber = @ItemNumber) = 0 BEGIN
    DECLARE @Child varchar(50), @Qty int, @n int = 0, @ChildNo nvarchar(255), @ChildID int, @ChildDate datetime2(2) = dateadd(day, -1, @DateReq)
    DECLARE c CURSOR LOCAL FAST_FORWARD FOR SELECT ChildItem, Qty FROM dbo.bm_prs WHERE ItemNumber = @ItemNumber ORDER BY ChildItem
    OPEN c
    FETCH NEXT FROM c INTO @Child, @Qty
    WHILE @@FETCH_STATUS = 0 BEGIN
      SET @n = @n + 1
      SET @ChildNo = @JobNo + '-' + convert(varchar(10), @n)
      SET @ChildID = 0
      DECLARE @ChildQty int = @Qty * @SAQ
      EXEC dbo.int_add_jobno @WorkOrderID, @ChildNo, @Child, @ItemNumber, @JobNoID, @Qty, @ChildDate, 200, @CustomerID, 0, @ChildQty, @ChildID OUTPUT
      FETCH NEXT FROM c INTO @Child, @Qty
    END
    CLOSE c
    DEALLOCATE c
  END
END
GO

CREATE PROCEDURE dbo.int_inv_avg_item_val
  @ItemNumber varchar(50) = NULL,
  @Qty int = NULL,
  @UnitValue decimal(19,5) = NULL,
  @AvgVal decimal(19,5) = NULL
AS
BEGIN
  SET NOCOUNT ON
  -- Keeps a dated snapshot of the item's stock and average value (for valuations at a past date).
  -- @AvgVal other than 0 sets the average value first.
  IF isnull(@AvgVal, 0) <> 0 UPDATE dbo.inv_in SET AvgVal = @AvgVal WHERE ItemNumber = @ItemNumber
  INSERT dbo.ar_inv_avg (ItemNumber, AvgVal, Stock, DateRaised)
  SELECT @ItemNumber, isnull(i.AvgVal, 0), isnull((SELECT sum(LocStock + isnull(RStock, 0)) FROM dbo.inv_sf s WHERE s.ItemNumber = @ItemNumber), 0), getdate()
  FROM dbo.inv_in i WHERE i.ItemNumber = @ItemNumber
END
GO

CREATE PROCEDURE dbo.int_inv_dereserve2
  @JobNoID int,
  @UpdateOrder bit,
  @DrLocationID int,
  @DrQty int
AS
BEGIN
  SET NOCOUNT ON
  -- Gives a job's reserved stock back to its locations: one location (@DrLocationID above 0) or
  -- all, @DrQty of it or everything (@DrQty -1). @UpdateOrder also puts the job back to open.
  DECLARE @r TABLE (RecordID int, LocationID int, Qty int, isComp bit)
  INSERT @r SELECT RecordID, LocationID, CASE WHEN @DrQty >= 0 AND @DrQty < Qty THEN @DrQty ELSE Qty END, isComp
  FROM dbo.pln_resrv WHERE JobNoID = @JobNoID AND (isnull(@DrLocationID, 0) = 0 OR LocationID = @DrLocationID)
  UPDATE s SET LocStock = isnull(s.LocStock, 0) + x.Qty, RStock = isnull(s.RStock, 0) - x.Qty, LastUpdated = getdate()
  FROM dbo.inv_sf s JOIN (SELECT LocationID, sum(Qty) AS Qty FROM @r GROUP BY LocationID) x ON s.LocationID = x.LocationID
  UPDATE p SET RQty = isnull(p.RQty, 0) - isnull((SELECT sum(Qty) FROM @r WHERE isnull(isComp, 0) = 0), 0),
    RInvQty = isnull(p.RInvQty, 0) - isnull((SELECT sum(Qty) FROM @r WHERE isComp = 1), 0),
    StatusID = CASE WHEN @UpdateOrder = 1 THEN 3 ELSE p.StatusID END
  FROM dbo.pro_cur p WHERE p.JobNoID = @JobNoID
  UPDATE v SET Qty = v.Qty - r.Qty FROM dbo.pln_resrv v JOIN @r r ON v.RecordID = r.RecordID
  DELETE dbo.pln_resrv WHERE JobNoID = @JobNoID AND Qty <= 0
END
GO

CREATE PROCEDURE dbo.int_inv_ord_hdr
  @ItemNumber varchar(50) = NULL
AS
BEGIN
  SET NOCOUNT ON
  -- An item's stock and order position in stock units: TS total stock (free and reserved), TSINV stock in inventory
  -- (type 1) locations, OS stock in the other locations, RS reserved, OP on pick lists and OPR the
  -- part of it that is reserved; BO open back orders (purchase and production, stock orders aside),
  -- cReq the back orders raised for parent assemblies, BOCOMP already completed against them, SO
  -- stock orders, Req open sales lines.
  SELECT i.ItemNumber, i.ItemDesc AS [Description],
    isnull(s.TS, 0) AS TS, isnull(s.TSINV, 0) AS TSINV, isnull(s.TS, 0) - isnull(s.TSINV, 0) AS OS, isnull(s.RS, 0) AS RS,
    isnull((SELECT sum(p.PQty) FROM dbo.sh_pk p WHERE p.ItemNumber = i.ItemNumber AND p.StatusID = 35), 0) AS OP,
    isnull((SELECT sum(p.PQty) FROM dbo.sh_pk p WHERE p.ItemNumber = i.ItemNumber AND p.StatusID = 35
      AND EXISTS (SELECT 1 FROM dbo.pln_resrv r WHERE r.JobNoID = p.LineID)), 0) AS OPR,
    isnull(o.BO, 0) AS BO, isnull(o.cReq, 0) AS cReq, isnull(o.BOCOMP, 0) AS BOCOMP, isnull(o.SO, 0) AS SO,
    isnull((SELECT sum(l.OrderQty * isnull(l.uomMultiple, 1)) FROM dbo.oe_lns l WHERE l.ItemNumber = i.ItemNumber AND isnull(l.StatusID, 0) <> 99), 0) AS Req
  FROM dbo.inv_in i
    OUTER APPLY (SELECT sum(isnull(f.LocStock, 0) + isnull(f.RStock, 0)) AS TS, sum(CASE WHEN f.LocationTypeID = 1 THEN isnull(f.LocStock, 0) + isnull(f.RStock, 0) ELSE 0 END) AS TSINV, sum(f.RStock) AS RS
      FROM dbo.inv_sf f WHERE f.ItemNumber = i.ItemNumber) s
    OUTER APPLY (SELECT sum(CASE WHEN isnull(c.OrderSourceID, 0) <> 100 THEN c.OrQty * isnull(c.uomMultiple, 1) ELSE 0 END) AS BO,
        sum(CASE WHEN c.OrderSourceID = 200 THEN c.OrQty * isnull(c.uomMultiple, 1) ELSE 0 END) AS cReq,
        sum(CASE WHEN isnull(c.OrderSourceID, 0) <> 100 THEN isnull(c.RecQty, 0) ELSE 0 END) AS BOCOMP,
        sum(CASE WHEN c.OrderSourceID = 100 THEN c.OrQty * isnull(c.uomMultiple, 1) ELSE 0 END) AS SO
      FROM dbo.pro_cur c WHERE c.ItemNumber = i.ItemNumber) o
  WHERE i.ItemNumber = @ItemNumber
END
GO

CREATE PROCEDURE dbo.int_inv_reserve
  @JobNoID int,
  @LocationID int,
  @isComp bit,
  @Qty int
AS
BEGIN
  SET NOCOUNT ON
  -- Reserves @Qty of the stock at @LocationID for a job: it moves from the location's free stock
  -- to its reserved stock. Returns 99, or 1 when the location holds too little.
  DECLARE @ItemNumber varchar(50)
  SELECT @ItemNumber = ItemNumber FROM dbo.inv_sf WHERE LocationID = @LocationID AND isnull(LocStock, 0) >= @Qty
  IF @ItemNumber IS NULL BEGIN SELECT 1 RETURN END
  UPDATE dbo.inv_sf SET LocStock = LocStock - @Qty, RStock = isnull(RStock, 0) + @Qty, LastUpdated = getdate() WHERE LocationID = @LocationID
  INSERT dbo.pln_resrv (JobNoID, LocationID, ItemNumber, Qty, isComp, DateRaised) VALUES (@JobNoID, @LocationID, @ItemNumber, @Qty, @isComp, getdate())
  IF @isComp = 1 UPDATE dbo.pro_cur SET RInvQty = isnull(RInvQty, 0) + @Qty WHERE JobNoID = @JobNoID
  ELSE UPDATE dbo.pro_cur SET RQty = isnull(RQty, 0) + @Qty WHERE JobNoID = @JobNoID
  SELECT 99
END
GO

CREATE PROCEDURE dbo.inv_admin_edit_load
  @Count int
AS
BEGIN
  SET NOCOUNT ON
  -- The item code tables the screens edit; @Count adds how many records use each code (Count, Usage).
  SELECT MaterialID, Material, Code, CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.inv_in i WHERE i.MaterialID = m.MaterialID) ELSE 0 END AS [Count] FROM dbo.inv_mat m ORDER BY Material
  SELECT CodeID, Code, CodeDescription, isnull(Value, 0) AS Cost, CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.inv_bc b WHERE b.CodeID = d.CodeID) ELSE 0 END AS [Count] FROM dbo.inv_dc_ty d ORDER BY Code
  SELECT CodeID, Code, CodeDescription, CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.ar_rj r WHERE r.CodeID = j.CodeID) ELSE 0 END AS [Count] FROM dbo.inv_rj_ty j ORDER BY Code
  SELECT uomID, uomDescription, uomMultiple, TypeID, parentID, uomDescription AS Unit, uomMultiple AS Multiple,
    CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.inv_in i WHERE i.uomID = u.uomID) ELSE 0 END AS Usage, LastUpdated
  FROM dbo.inv_uom u ORDER BY uomDescription
  SELECT CodeID, Code, CodeName, CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.inv_in i WHERE i.clrID = c.CodeID) ELSE 0 END AS Usage, LastUpdated FROM dbo.inv_clr c ORDER BY CodeName
  SELECT CodeID, Code, CodeName, CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.inv_in i WHERE i.SizeID = s.CodeID) ELSE 0 END AS [Count] FROM dbo.inv_sz s ORDER BY CodeName
  SELECT CodeID, Code, CodeName, CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.inv_in i WHERE i.BrdID = b.CodeID) ELSE 0 END AS [Count] FROM dbo.inv_brd b ORDER BY CodeName
END
GO

CREATE PROCEDURE dbo.inv_admin_nonedit_load
AS
BEGIN
  SET NOCOUNT ON
  -- The fixed item code tables: build/buy, location types, sale price types, stock transaction types, BOM levels.
  SELECT BuildBuyID, BuildBuy FROM dbo.inv_bb ORDER BY BuildBuyID
  SELECT LocationTypeID, LocationCode, LocationType FROM dbo.inv_loc_ty ORDER BY LocationTypeID
  SELECT TypeID, TypeName AS [Type] FROM dbo.inv_sp_ty ORDER BY TypeID
  SELECT TransactionTypeID, TransactionType FROM dbo.inv_trn_ty ORDER BY TransactionTypeID
  SELECT LevelsID, Levels FROM dbo.inv_lvl ORDER BY LevelsID
END
GO

CREATE PROCEDURE dbo.inv_alt_sources_load
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- The supplier contracts for the item, cheapest first (the screen edits and saves them by
  -- TransactionID), then the item's last receipts.
  SELECT c.TransactionID, c.AccountID, c.AccountID AS AccountNo, isnull(a.AccountName, '') AS Supplier, isnull(cur.Currency, '') AS Currency,
    isnull(c.ContractNo, '') AS ContractNo, c.MinQty AS MinQuantity, c.UnitPrice, isnull(c.LeadTime, 0) AS LeadTime, isnull(c.DefaultContract, 0) AS DefaultContract,
    c.uomID, isnull(u.uomDescription, '') AS Unit, isnull(u.uomMultiple, 1) AS uomMultiple, isnull(cur.CurrencySymbol, '') AS CurrencySymbol, c.LastUpdated
  FROM dbo.su_con c LEFT JOIN dbo.pl_acc a ON c.AccountID = a.AccountID LEFT JOIN dbo.inv_uom u ON c.uomID = u.uomID
    LEFT JOIN dbo.cmp_cur cur ON a.CurrencyID = cur.CurrencyID
  WHERE c.ItemNumber = @ItemNumber ORDER BY c.UnitPrice
  SELECT TOP 10 l.DateCompleted AS [Date], l.SupplierID AS AccountNo, isnull(a.AccountName, '') AS [Name], l.Rec AS Quantity, l.UnitPrice
  FROM dbo.ar_lns l LEFT JOIN dbo.pl_acc a ON l.SupplierID = a.AccountID
  WHERE l.ItemNumber = @ItemNumber AND l.BuildBuy = 1 ORDER BY l.DateCompleted DESC
END
GO

CREATE PROCEDURE dbo.inv_build_m_load
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  SELECT ItemNumber, isnull(BuildInstr, '') AS BuildInstr, isnull(RevisionNo, '') AS RevisionNo, isnull(ProcessID, '') AS ProcessID, LastUpdated
  FROM dbo.inv_prod WHERE ItemNumber = @ItemNumber
END
GO

CREATE PROCEDURE dbo.inv_cat_br_load
  @CategoryID int
AS
BEGIN
  SET NOCOUNT ON
  -- The category tree below @CategoryID (0 gives the whole tree), parents before children, with
  -- the number of sub-categories and of items in each.
  ;WITH t AS (
    SELECT CategoryID, ParentCategoryID, Category, 0 AS Lvl FROM dbo.inv_ty WHERE (@CategoryID = 0 AND isnull(ParentCategoryID, 0) = 0) OR CategoryID = @CategoryID
    UNION ALL
    SELECT c.CategoryID, c.ParentCategoryID, c.Category, t.Lvl + 1 FROM dbo.inv_ty c JOIN t ON c.ParentCategoryID = t.CategoryID)
  SELECT CategoryID, isnull(ParentCategoryID, 0) AS ParentCategoryID, Category,
    (SELECT count(*) FROM dbo.inv_ty c WHERE c.ParentCategoryID = t.CategoryID) AS ChildCount,
    (SELECT count(*) FROM dbo.inv_in i WHERE i.CategoryID = t.CategoryID) AS ItemCount
  FROM t ORDER BY Lvl, Category
END
GO

CREATE PROCEDURE dbo.inv_cat_load
  @ItemNumber varchar(50),
  @PriceTypeID int
AS
BEGIN
  SET NOCOUNT ON
  -- An item's catalog page: the item with its code names, its catalog text, images, prices of one
  -- price type and specification lines.
  SELECT i.ItemNumber, i.ItemDesc, i.uomID, isnull(i.Discontinued, 0) AS Discontinued, i.CategoryID,
    isnull(b.CodeName, '') AS Brand, isnull(c.CodeName, '') AS Colour, isnull(m.Material, '') AS Material,
    isnull(i.nWeight, 0) AS [Weight], isnull(i.gWeight, 0) AS GrossWeight,
    isnull(i.DimensionL, 0) AS [Length], isnull(i.DimensionW, 0) AS Width, isnull(i.DimensionH, 0) AS Height
  FROM dbo.inv_in i LEFT JOIN dbo.inv_brd b ON i.BrdID = b.CodeID LEFT JOIN dbo.inv_clr c ON i.clrID = c.CodeID
    LEFT JOIN dbo.inv_mat m ON i.MaterialID = m.MaterialID
  WHERE i.ItemNumber = @ItemNumber
  SELECT ItemNumber, isnull(DisplayTitle, '') AS DisplayTitle, isnull(DisplayDescription, '') AS DisplayDescription, isnull(BodyText, '') AS BodyText, DateRaised, LastUpdated
  FROM dbo.inv_cat WHERE ItemNumber = @ItemNumber
  SELECT g.RecordID, g.ViewID, isnull(v.Label, '') AS [View], g.ImageID, g.FilePath AS RelativePath, g.CaptionText
  FROM dbo.inv_image g LEFT JOIN dbo.app_lbl_views v ON g.ViewID = v.CodeID WHERE g.ItemNumber = @ItemNumber ORDER BY g.ViewID, g.RecordID
  SELECT s.QtyBreak AS MinQuantity, s.UnitPrice, isnull(u.uomDescription, '') AS Unit, s.LeadTime, s.RecordID
  FROM dbo.inv_sp s LEFT JOIN dbo.inv_uom u ON s.uomID = u.uomID WHERE s.ItemNumber = @ItemNumber AND s.TypeID = @PriceTypeID ORDER BY s.QtyBreak
  SELECT RecordID, LineDescription FROM dbo.inv_spec WHERE ItemNumber = @ItemNumber ORDER BY RecordID
END
GO

CREATE PROCEDURE dbo.inv_dc
  @ItemNumber varchar(50),
  @LogType varchar(255),
  @Qty int,
  @LocationID int,
  @TransactionTypeID tinyint,
  @Reference nvarchar(255),
  @UnitCreditValue decimal(19,5),
  @BranchID int,
  @KeyID int
AS
BEGIN
  SET NOCOUNT ON
  -- Moves stock in ('Credit') or out ('Debit') of one location and logs the movement signed.
  -- A credit with a unit value re-averages the item's value; a branch other than 0 is logged as
  -- an external movement. Returns 99, or 1 when the location does not exist.
  DECLARE @signed int = CASE WHEN @LogType = 'Credit' THEN @Qty ELSE -@Qty END
  IF NOT EXISTS (SELECT 1 FROM dbo.inv_sf WHERE LocationID = @LocationID) BEGIN SELECT 1 RETURN END
  IF @LogType = 'Credit' AND isnull(@UnitCreditValue, 0) > 0 AND @Qty > 0 BEGIN
    DECLARE @stock int = isnull((SELECT sum(LocStock + isnull(RStock, 0)) FROM dbo.inv_sf WHERE ItemNumber = @ItemNumber), 0)
    UPDATE dbo.inv_in SET AvgVal = CASE WHEN @stock + @Qty <= 0 THEN @UnitCreditValue
      ELSE (CASE WHEN @stock < 0 THEN 0 ELSE @stock END * isnull(AvgVal, 0) + @Qty * @UnitCreditValue) / (CASE WHEN @stock < 0 THEN 0 ELSE @stock END + @Qty) END
    WHERE ItemNumber = @ItemNumber
    EXEC dbo.int_inv_avg_item_val @ItemNumber, @Qty, @UnitCreditValue, 0
  END
  UPDATE dbo.inv_sf SET LocStock = isnull(LocStock, 0) + @signed, LastUpdated = getdate() WHERE LocationID = @LocationID
  INSERT dbo.ar_inv_mov (ItemNumber, Qty, LocationID, TypeID, Reference, KeyID, LotID, DateLogged)
  SELECT @ItemNumber, @signed, @LocationID, @TransactionTypeID, @Reference, @KeyID, LotID, getdate() FROM dbo.inv_sf WHERE LocationID = @LocationID
  IF isnull(@BranchID, 0) <> 0
    INSERT dbo.ext_inv_mov (AccountID, BranchID, ItemNumber, Qty, LocationID, Reference, UnitValue, DateLogged)
    SELECT 0, @BranchID, @ItemNumber, @signed, @LocationID, @Reference, isnull(AvgVal, 0), getdate() FROM dbo.inv_in WHERE ItemNumber = @ItemNumber
  SELECT 99
END
GO

CREATE PROCEDURE dbo.inv_dc_tr
  @ItemNumber varchar(50),
  @Qty int,
  @LocationID int,
  @LocationIDTo int,
  @TransactionTypeID tinyint,
  @Reference nvarchar(255)
AS
BEGIN
  SET NOCOUNT ON
  -- Moves @Qty of an item from @LocationID to @LocationIDTo, with the source's lot: the destination
  -- takes that lot and both moves are logged against it. Returns 99, 1 when either location is
  -- missing, 2 when the source holds too little and 5 when the destination holds another lot.
  IF NOT EXISTS (SELECT 1 FROM dbo.inv_sf WHERE LocationID = @LocationID) OR NOT EXISTS (SELECT 1 FROM dbo.inv_sf WHERE LocationID = @LocationIDTo)
    BEGIN SELECT 1 RETURN END
  IF (SELECT isnull(LocStock, 0) FROM dbo.inv_sf WHERE LocationID = @LocationID) < @Qty BEGIN SELECT 2 RETURN END
  DECLARE @LotID int = (SELECT isnull(LotID, 0) FROM dbo.inv_sf WHERE LocationID = @LocationID)
  IF @LotID > 0 AND EXISTS (SELECT 1 FROM dbo.inv_sf WHERE LocationID = @LocationIDTo AND LotID > 0 AND LotID <> @LotID)
    BEGIN SELECT 5 RETURN END
  UPDATE dbo.inv_sf SET LocStock = LocStock - @Qty, LastUpdated = getdate() WHERE LocationID = @LocationID
  UPDATE dbo.inv_sf SET LocStock = isnull(LocStock, 0) + @Qty, LotID = CASE WHEN @LotID > 0 THEN @LotID ELSE LotID END, LastUpdated = getdate()
  WHERE LocationID = @LocationIDTo
  INSERT dbo.ar_inv_mov (ItemNumber, Qty, LocationID, TypeID, Reference, KeyID, LotID, DateLogged)
  VALUES (@ItemNumber, -@Qty, @LocationID, @TransactionTypeID, @Reference, @LocationIDTo, @LotID, getdate()),
         (@ItemNumber, @Qty, @LocationIDTo, @TransactionTypeID, @Reference, @LocationID, @LotID, getdate())
  SELECT 99
END
GO

CREATE PROCEDURE dbo.inv_details_update
  @ItemNumber varchar(50),
  @Weight decimal(19,5),
  @GrossWeight decimal(19,5),
  @ReOrderLevel int,
  @ReOrderQty int,
  @BaseUnit int,
  @NonStock bit,
  @ItemDesc nvarchar(255),
  @SupplierDesc nvarchar(255),
  @BuildBuy tinyint,
  @LevelsID tinyint,
  @ItemTypeID int,
  @ItemMaterialID int,
  @SizeL decimal(19,5),
  @SizeW decimal(19,5),
  @SizeH decimal(19,5),
  @EAN bigint,
  @ClrID int,
  @SizeID int,
  @brdID int,
  @LotReq bit,
  @SerReq bit
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.inv_in SET nWeight = @Weight, gWeight = @GrossWeight, ReOrderLevel = @ReOrderLevel, ReOrderQty = @ReOrderQty, uomID = @BaseUnit,
    NonStock = @NonStock, ItemDesc = @ItemDesc, SupplierDesc = @SupplierDesc, BuildBuy = @BuildBuy, LevelsID = @LevelsID,
    CategoryID = @ItemTypeID, MaterialID = @ItemMaterialID, DimensionL = @SizeL, DimensionW = @SizeW, DimensionH = @SizeH,
    EAN = CASE WHEN @EAN = 0 THEN NULL ELSE @EAN END, clrID = @ClrID, SizeID = @SizeID, BrdID = @brdID, LotReq = @LotReq, SerReq = @SerReq,
    LastUpdated = getdate()
  WHERE ItemNumber = @ItemNumber
END
GO

CREATE PROCEDURE dbo.inv_in_match
  @str varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  -- Items whose number or description starts with the search text (the first ten).
  SELECT TOP 10 i.ItemNumber, i.ItemDesc AS [Description], i.uomID
  FROM dbo.inv_in i
  WHERE i.ItemNumber LIKE @str + '%' OR i.ItemDesc LIKE @str + '%'
  ORDER BY i.ItemNumber
END
GO

CREATE PROCEDURE dbo.inv_no_locations
AS
BEGIN
  SET NOCOUNT ON
  -- Stocked items that have no stock location yet.
  SELECT i.ItemNumber, i.ItemDesc AS [Description], i.SupplierDesc AS Description2
  FROM dbo.inv_in i
  WHERE isnull(i.NonStock, 0) = 0 AND NOT EXISTS (SELECT 1 FROM dbo.inv_sf s WHERE s.ItemNumber = i.ItemNumber)
  ORDER BY i.ItemNumber
END
GO

CREATE PROCEDURE dbo.inv_order_details
  @ItemNumber varchar(50),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Purchase and production orders of an item: the open ones, then those completed in the period.
  SELECT p.JobNoID, p.JobNo AS [LineNo], p.DateRaised AS [Date], p.DateReq AS [Required], p.OrderQty, p.OrQty AS OnOrder,
    p.OrderQty * isnull(p.uomMultiple, 1) AS QuantitySKU, isnull(bb.BuildBuy, '') AS [Type], isnull(st.StatusName, '') AS [Status],
    p.SupplierID AS AccountNo, p.StockOrderX
  FROM dbo.pro_cur p LEFT JOIN dbo.inv_bb bb ON p.BuildBuy = bb.BuildBuyID LEFT JOIN dbo.pro_st st ON p.StatusID = st.StatusID
  WHERE p.ItemNumber = @ItemNumber ORDER BY p.DateReq
  SELECT a.JobNoID, a.JobNo AS [LineNo], a.DateRaised, a.DateCompleted AS Completed, a.OrderQty AS Quantity, isnull(a.OrQty, 0) AS OnOrder,
    a.OrderQty * isnull(a.uomMultiple, 1) AS QuantitySKU, isnull(bb.BuildBuy, '') AS [Type], a.SupplierID AS AccountNo, a.StockOrderX
  FROM dbo.ar_lns a LEFT JOIN dbo.inv_bb bb ON a.BuildBuy = bb.BuildBuyID
  WHERE a.ItemNumber = @ItemNumber AND a.DateCompleted BETWEEN @fromDate AND @tillDate ORDER BY a.DateCompleted
END
GO

CREATE PROCEDURE dbo.inv_order_details2
  @ItemNumber varchar(50),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Sales order lines of an item: the open ones, then those shipped in the period.
  SELECT l.WorkOrderID, l.WorkOrder AS [LineNo], l.DateRaised AS [Date], l.DateReq AS [Required], l.OrderQty, isnull(l.OrQty, 0) AS OnOrder,
    l.OrderQty * isnull(l.uomMultiple, 1) AS QuantitySKU, l.AccountID AS AccountNo, isnull(cu.AccountName, '') AS [Name], isnull(st.StatusName, '') AS [Status]
  FROM dbo.oe_lns l LEFT JOIN dbo.sl_acc cu ON l.AccountID = cu.AccountID LEFT JOIN dbo.pro_st st ON l.StatusID = st.StatusID
  WHERE l.ItemNumber = @ItemNumber ORDER BY l.DateReq
  SELECT l.WorkOrderID, l.WorkOrder AS [LineNo], l.DateRaised, l.DateShipped AS Completed, l.OrderQty AS Quantity, 0 AS OnOrder,
    l.OrderQty * isnull(l.uomMultiple, 1) AS QuantitySKU, l.AccountID AS AccountNo, isnull(cu.AccountName, '') AS [Name]
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.sl_acc cu ON l.AccountID = cu.AccountID
  WHERE l.ItemNumber = @ItemNumber AND l.DateShipped BETWEEN @fromDate AND @tillDate ORDER BY l.DateShipped
END
GO

CREATE PROCEDURE dbo.inv_rj_insert
  @TypeID int,
  @Qty int,
  @JobNoID int,
  @QtyReceived int
AS
BEGIN
  SET NOCOUNT ON
  -- Rejected quantity found when receiving a job, by reject type.
  INSERT dbo.ar_rj (JobNoID, WorkOrderID, JobNo, ItemNumber, TypeID, CodeID, Qty, CompletedQty, AccountID, DateRaised)
  SELECT JobNoID, WorkOrderID, JobNo, ItemNumber, @TypeID, @TypeID, @Qty, @QtyReceived, SupplierID, getdate() FROM dbo.pro_cur WHERE JobNoID = @JobNoID
END
GO

CREATE PROCEDURE dbo.inv_rpt_attrib
  @typeclassmatID int,
  @TypeClassMat varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  -- Items of one category ('type'), colour ('class') or material ('mat') for the price list.
  SELECT i.ItemNumber, i.ItemDesc AS [Description], i.SupplierDesc AS Description2, isnull(u.uomDescription, '') AS Unit
  FROM dbo.inv_in i LEFT JOIN dbo.inv_uom u ON i.uomID = u.uomID
  WHERE (@TypeClassMat = 'type' AND i.CategoryID = @typeclassmatID) OR (@TypeClassMat = 'class' AND i.clrID = @typeclassmatID)
     OR (@TypeClassMat = 'mat' AND i.MaterialID = @typeclassmatID)
  ORDER BY i.ItemNumber
END
GO

CREATE PROCEDURE dbo.inv_rpt_av
  @filterBy varchar(255),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Stock valuation at @tillDate, average cost; summed by the grouping
  -- in @filterBy: Type (item category), Material, BM (bill-of-material level), else all items. Two
  -- columns, the grouping and its value, under StockValuationPage's two headers.
  SELECT CASE @filterBy WHEN 'Type' THEN isnull(t.Category, '') WHEN 'Material' THEN isnull(mt.Material, '') WHEN 'BM' THEN isnull(lv.Levels, '')
      ELSE 'All Items' END AS Summary,
    convert(decimal(19,2), sum((isnull(s.Stock, 0) - isnull(m.Moved, 0)) * isnull(v.AvgVal, isnull(i.AvgVal, 0)))) AS [Value]
  FROM dbo.inv_in i LEFT JOIN dbo.inv_ty t ON i.CategoryID = t.CategoryID LEFT JOIN dbo.inv_mat mt ON i.MaterialID = mt.MaterialID
    LEFT JOIN dbo.inv_lvl lv ON i.LevelsID = lv.LevelsID
    OUTER APPLY (SELECT sum(LocStock + isnull(RStock, 0)) AS Stock FROM dbo.inv_sf WHERE ItemNumber = i.ItemNumber) s
    OUTER APPLY (SELECT sum(Qty) AS Moved FROM dbo.ar_inv_mov WHERE ItemNumber = i.ItemNumber AND DateLogged > @tillDate) m
    OUTER APPLY (SELECT TOP 1 AvgVal FROM dbo.ar_inv_avg WHERE ItemNumber = i.ItemNumber AND DateRaised <= @tillDate ORDER BY DateRaised DESC) v
  WHERE isnull(i.NonStock, 0) = 0
  GROUP BY CASE @filterBy WHEN 'Type' THEN isnull(t.Category, '') WHEN 'Material' THEN isnull(mt.Material, '') WHEN 'BM' THEN isnull(lv.Levels, '')
      ELSE 'All Items' END
  ORDER BY 1
END
GO

CREATE PROCEDURE dbo.inv_rpt_fi
  @filterBy varchar(255),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Stock valuation at @tillDate, first in, first out: the stock left at the latest receipt cost; summed by the grouping
  -- in @filterBy: Type (item category), Material, BM (bill-of-material level), else all items. Two
  -- columns, the grouping and its value, under StockValuationPage's two headers.
  SELECT CASE @filterBy WHEN 'Type' THEN isnull(t.Category, '') WHEN 'Material' THEN isnull(mt.Material, '') WHEN 'BM' THEN isnull(lv.Levels, '')
      ELSE 'All Items' END AS Summary,
    convert(decimal(19,2), sum((isnull(s.Stock, 0) - isnull(m.Moved, 0)) * isnull(r.UnitCost, isnull(i.AvgVal, 0)))) AS [Value]
  FROM dbo.inv_in i LEFT JOIN dbo.inv_ty t ON i.CategoryID = t.CategoryID LEFT JOIN dbo.inv_mat mt ON i.MaterialID = mt.MaterialID
    LEFT JOIN dbo.inv_lvl lv ON i.LevelsID = lv.LevelsID
    OUTER APPLY (SELECT sum(LocStock + isnull(RStock, 0)) AS Stock FROM dbo.inv_sf WHERE ItemNumber = i.ItemNumber) s
    OUTER APPLY (SELECT sum(Qty) AS Moved FROM dbo.ar_inv_mov WHERE ItemNumber = i.ItemNumber AND DateLogged > @tillDate) m
    OUTER APPLY (SELECT TOP 1 UnitPrice AS UnitCost FROM dbo.ar_lns
                 WHERE ItemNumber = i.ItemNumber AND DateCompleted <= @tillDate ORDER BY DateCompleted DESC) r
  WHERE isnull(i.NonStock, 0) = 0
  GROUP BY CASE @filterBy WHEN 'Type' THEN isnull(t.Category, '') WHEN 'Material' THEN isnull(mt.Material, '') WHEN 'BM' THEN isnull(lv.Levels, '')
      ELSE 'All Items' END
  ORDER BY 1
END
GO

CREATE PROCEDURE dbo.inv_rpt_li
  @filterBy varchar(255),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Stock valuation at @tillDate, last in, first out: the stock left at the earliest receipt cost from @fromDate; summed by the grouping
  -- in @filterBy: Type (item category), Material, BM (bill-of-material level), else all items. Two
  -- columns, the grouping and its value, under StockValuationPage's two headers.
  SELECT CASE @filterBy WHEN 'Type' THEN isnull(t.Category, '') WHEN 'Material' THEN isnull(mt.Material, '') WHEN 'BM' THEN isnull(lv.Levels, '')
      ELSE 'All Items' END AS Summary,
    convert(decimal(19,2), sum((isnull(s.Stock, 0) - isnull(m.Moved, 0)) * isnull(r.UnitCost, isnull(i.AvgVal, 0)))) AS [Value]
  FROM dbo.inv_in i LEFT JOIN dbo.inv_ty t ON i.CategoryID = t.CategoryID LEFT JOIN dbo.inv_mat mt ON i.MaterialID = mt.MaterialID
    LEFT JOIN dbo.inv_lvl lv ON i.LevelsID = lv.LevelsID
    OUTER APPLY (SELECT sum(LocStock + isnull(RStock, 0)) AS Stock FROM dbo.inv_sf WHERE ItemNumber = i.ItemNumber) s
    OUTER APPLY (SELECT sum(Qty) AS Moved FROM dbo.ar_inv_mov WHERE ItemNumber = i.ItemNumber AND DateLogged > @tillDate) m
    OUTER APPLY (SELECT TOP 1 UnitPrice AS UnitCost FROM dbo.ar_lns
                 WHERE ItemNumber = i.ItemNumber AND DateCompleted BETWEEN @fromDate AND @tillDate ORDER BY DateCompleted) r
  WHERE isnull(i.NonStock, 0) = 0
  GROUP BY CASE @filterBy WHEN 'Type' THEN isnull(t.Category, '') WHEN 'Material' THEN isnull(mt.Material, '') WHEN 'BM' THEN isnull(lv.Levels, '')
      ELSE 'All Items' END
  ORDER BY 1
END
GO

CREATE PROCEDURE dbo.inv_source_load
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- Where an item comes from: its sourcing fields with the default supplier contract, then its
  -- fixed build costs, standard selling price (first break of price type 1) and similar items.
  SELECT i.ItemNumber, isnull(a.AccountName, '') AS AccountName, isnull(cur.CurrencySymbol, '') AS CurrencySymbol,
    isnull(c.UnitPrice, 0) AS UnitPrice, isnull(u.uomDescription, '') AS POUnit, isnull(i.DefaultLeadTime, 0) AS LeadTimeB,
    isnull(i.ReSetCostsOnOrderComp, 0) AS ReSetCostsOnOrderComp, isnull(i.AvgVal, 0) AS AvgVal,
    isnull(i.Discontinued, 0) AS Discontinued, isnull(i.Manufacturer, '') AS Manufacturer, i.BuildBuy
  FROM dbo.inv_in i
    OUTER APPLY (SELECT TOP 1 * FROM dbo.su_con s WHERE s.ItemNumber = i.ItemNumber ORDER BY s.DefaultContract DESC, s.UnitPrice) c
    LEFT JOIN dbo.pl_acc a ON c.AccountID = a.AccountID
    LEFT JOIN dbo.cmp_cur cur ON a.CurrencyID = cur.CurrencyID
    LEFT JOIN dbo.inv_uom u ON c.uomID = u.uomID
  WHERE i.ItemNumber = @ItemNumber
  SELECT isnull((SELECT sum(b.Units * b.UnitValue) FROM dbo.inv_bc b WHERE b.ItemNumber = @ItemNumber), 0) AS OtherCostsFixed,
    isnull(p.SSPUM, '') AS SSPUM, isnull(p.SSP, 0) AS SSP,
    (SELECT count(*) FROM dbo.inv_sim s WHERE s.ItemNumber = @ItemNumber) AS SimilarCount
  FROM (SELECT 1 AS One) x
    OUTER APPLY (SELECT TOP 1 sp.UnitPrice AS SSP, u.uomDescription AS SSPUM FROM dbo.inv_sp sp LEFT JOIN dbo.inv_uom u ON sp.uomID = u.uomID
      WHERE sp.ItemNumber = @ItemNumber AND sp.TypeID = 1 ORDER BY sp.QtyBreak) p
END
GO

CREATE PROCEDURE dbo.inv_sp_percent_update
  @CategoryID int,
  @PriceTypeID int,
  @Percentage decimal(19,5)
AS
BEGIN
  SET NOCOUNT ON
  -- Raises (or lowers) the sale prices of one price type for every item of a category by @Percentage.
  UPDATE s SET UnitPrice = round(s.UnitPrice * (1 + @Percentage / 100), 2), LastUpdated = getdate()
  FROM dbo.inv_sp s JOIN dbo.inv_in i ON s.ItemNumber = i.ItemNumber
  WHERE i.CategoryID = @CategoryID AND s.TypeID = @PriceTypeID
END
GO

CREATE PROCEDURE dbo.inv_sro_update
  @ItemNumber varchar(50),
  @ReOrderLevel int,
  @ReOrderQty int
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.inv_in SET ReOrderLevel = @ReOrderLevel, ReOrderQty = @ReOrderQty, LastUpdated = getdate() WHERE ItemNumber = @ItemNumber
END
GO

CREATE PROCEDURE dbo.inv_stk_var
  @Qty int,
  @LocationID int,
  @TypeID tinyint,
  @RecordID int
AS
BEGIN
  SET NOCOUNT ON
  -- A stock-take count: @Qty is the counted stock of the location (LocStock + RStock, the stock
  -- the count list shows). The location's free stock takes the count less what is reserved; the
  -- line keeps the count as Stock and the adjustment as Qty, and the record's AdjustValue adds
  -- the adjustment's value.
  DECLARE @ItemNumber varchar(50), @old int, @RStock int, @UnitValue decimal(19,5)
  SELECT @ItemNumber = ItemNumber, @RStock = isnull(RStock, 0), @old = isnull(LocStock, 0) + isnull(RStock, 0) FROM dbo.inv_sf WHERE LocationID = @LocationID
  IF @ItemNumber IS NULL BEGIN SELECT 1 RETURN END
  SELECT @UnitValue = isnull(AvgVal, 0) FROM dbo.inv_in WHERE ItemNumber = @ItemNumber
  INSERT dbo.ar_inv_var (RecordID, ItemNumber, LocationID, Stock, Qty, UnitValue, DateRaised)
  VALUES (@RecordID, @ItemNumber, @LocationID, @Qty, @Qty - @old, isnull(@UnitValue, 0), getdate())
  UPDATE dbo.inv_sf SET LocStock = @Qty - @RStock, LastUpdated = getdate() WHERE LocationID = @LocationID
  IF @Qty <> @old
    INSERT dbo.ar_inv_mov (ItemNumber, Qty, LocationID, TypeID, Reference, KeyID, DateLogged)
    VALUES (@ItemNumber, @Qty - @old, @LocationID, @TypeID, 'Stock take', @RecordID, getdate())
  UPDATE dbo.inv_var SET ItemsCount = isnull(ItemsCount, 0) + 1, AdjustValue = AdjustValue + (@Qty - @old) * isnull(@UnitValue, 0) WHERE RecordID = @RecordID
  SELECT 99
END
GO

CREATE PROCEDURE dbo.mas_act_sum
  @WeekStart datetime2(2),
  @MonthStart datetime2(2),
  @YearStart datetime2(2),
  @YearEnd datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Production and purchasing completed this week, month and year to date.
  SELECT
    isnull((SELECT sum(Rec) FROM dbo.ar_lns WHERE BuildBuy = 0 AND DateCompleted BETWEEN @WeekStart AND @YearEnd), 0) AS BuiltWeek,
    isnull((SELECT sum(Rec) FROM dbo.ar_lns WHERE BuildBuy = 0 AND DateCompleted BETWEEN @MonthStart AND @YearEnd), 0) AS BuiltMonth,
    isnull((SELECT sum(Rec) FROM dbo.ar_lns WHERE BuildBuy = 0 AND DateCompleted BETWEEN @YearStart AND @YearEnd), 0) AS BuiltYear,
    isnull((SELECT sum(Rec) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @WeekStart AND @YearEnd), 0) AS ReceivedWeek,
    isnull((SELECT sum(Rec) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @MonthStart AND @YearEnd), 0) AS ReceivedMonth,
    isnull((SELECT sum(Rec) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @YearStart AND @YearEnd), 0) AS ReceivedYear,
    (SELECT count(*) FROM dbo.pro_cur) AS OpenJobs
END
GO

CREATE PROCEDURE dbo.mas_pln_load
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Master schedule: the stock orders (order source 100) required in the period, in the shape of
  -- the suggested-orders list (Suggested 0 here).
  SELECT p.DateRaised AS Raised, p.JobNo AS [LineNo], p.ItemNumber, isnull(i.ItemDesc, '') AS [Description], 0 AS Suggested,
    p.OrderQty AS Quantity, isnull(st.StatusName, '') AS [Status], p.JobNoID
  FROM dbo.pro_cur p LEFT JOIN dbo.inv_in i ON p.ItemNumber = i.ItemNumber LEFT JOIN dbo.pro_st st ON p.StatusID = st.StatusID
  WHERE p.OrderSourceID = 100 AND p.DateReq BETWEEN @fromDate AND @tillDate
  ORDER BY p.DateReq, p.JobNo
END
GO

CREATE PROCEDURE dbo.oe_ack_load_count
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Current orders by item: open sales lines per item (of one customer when @AccountID is not 0).
  SELECT l.ItemNumber, isnull(i.ItemDesc, '') AS [Description], count(*) AS Lines, sum(l.OrderQty) AS Quantity,
    sum(l.OrderQty * l.UnitPrice * (1 - isnull(l.ItemDiscount, 0))) AS Net
  FROM dbo.oe_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
  WHERE @AccountID = 0 OR l.AccountID = @AccountID
  GROUP BY l.ItemNumber, i.ItemDesc ORDER BY l.ItemNumber
END
GO

CREATE PROCEDURE dbo.oe_ack_load_cu
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Current orders by customer: open sales lines per customer (one customer when @AccountID is not 0).
  SELECT l.AccountID AS AccountNo, isnull(a.AccountName, '') AS [Name], count(*) AS Lines,
    sum(l.OrderQty * l.UnitPrice * (1 - isnull(l.ItemDiscount, 0))) AS Net
  FROM dbo.oe_lns l LEFT JOIN dbo.sl_acc a ON l.AccountID = a.AccountID
  WHERE @AccountID = 0 OR l.AccountID = @AccountID
  GROUP BY l.AccountID, a.AccountName ORDER BY l.AccountID
END
GO

CREATE PROCEDURE dbo.oe_act_sum
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Order entry in the period: lines taken, shipped and still open.
  SELECT
    (SELECT count(*) FROM dbo.oe_lns WHERE DateRaised BETWEEN @fromDate AND @tillDate)
      + (SELECT count(*) FROM dbo.ar_oe_lns WHERE DateRaised BETWEEN @fromDate AND @tillDate) AS LinesEntered,
    (SELECT count(*) FROM dbo.ar_oe_lns WHERE DispDate BETWEEN @fromDate AND @tillDate) AS LinesShipped,
    (SELECT count(*) FROM dbo.oe_lns) AS LinesOpen,
    isnull((SELECT sum(OrderQty * UnitPrice * (1 - isnull(ItemDiscount, 0))) FROM dbo.oe_lns), 0) AS OpenValue,
    isnull((SELECT sum(Disp * UnitPrice * (1 - isnull(LineDiscount, 0))) FROM dbo.ar_oe_lns WHERE DispDate BETWEEN @fromDate AND @tillDate), 0) AS ShippedValue
END
GO

CREATE PROCEDURE dbo.oe_attributes_load
  @Count bit
AS
BEGIN
  SET NOCOUNT ON
  -- Order entry code tables: order types, ship methods (Count: accounts using each), then the active special-price discount.
  SELECT OrderTypeID, OrderType, CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.oe_lns l WHERE l.OrderTypeID = t.OrderTypeID) ELSE 0 END AS Lines
  FROM dbo.oe_ty t ORDER BY OrderTypeID
  SELECT CodeID AS ShipMethodID, isnull(Code, '') AS ShipCode, CodeDescription AS ShipMethod, isnull(Value, 0) AS StdCharge,
    isnull(Value, 0) AS Cost, isnull(LeadTime, 0) AS LeadTime, isnull(Code, '') AS Terms,
    CASE WHEN @Count = 1 THEN (SELECT count(*) FROM dbo.sl_acc a WHERE a.ShipMethodID = m.CodeID) + (SELECT count(*) FROM dbo.pl_acc a WHERE a.ShipMethodID = m.CodeID) ELSE 0 END AS [Count]
  FROM dbo.disp_methods m ORDER BY CodeDescription
  SELECT RecordID, Code, CodeDescription, isnull(Percentage, 0) AS Percentage, StatusID FROM dbo.oe_disc WHERE StatusID = 22
END
GO

CREATE PROCEDURE dbo.oe_contract_check
  @AccountID int,
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- The prices a customer can buy an item at: the account's contracts (PriceTypeID 0, which the
  -- order screens look up first), then the item's sale prices of every price type (the screens
  -- pick the account's type, or the one chosen for a quotation without an account), lowest
  -- quantity break first.
  DECLARE @Symbol nvarchar(20) = isnull((SELECT TOP 1 cur.CurrencySymbol FROM dbo.sl_acc a JOIN dbo.cmp_cur cur ON a.CurrencyID = cur.CurrencyID WHERE a.AccountID = @AccountID),
    isnull((SELECT TOP 1 CurrencySymbol FROM dbo.cmp_cur WHERE BaseCurrency = 1), ''))
  SELECT c.ContractNo, c.MinQty AS MinQuantity, c.UnitPrice, c.uomID, isnull(u.uomDescription, '') AS Unit, isnull(u.uomMultiple, 1) AS uomMultiple,
    0 AS PriceTypeID, 'Contract' AS PriceType, @Symbol AS CurrencySymbol, isnull(c.LeadTime, 0) AS LeadTime
  FROM dbo.cu_con c LEFT JOIN dbo.inv_uom u ON c.uomID = u.uomID
  WHERE @AccountID > 0 AND c.AccountID = @AccountID AND c.ItemNumber = @ItemNumber
  UNION ALL
  SELECT '', s.QtyBreak, s.UnitPrice, s.uomID, isnull(u.uomDescription, ''), isnull(u.uomMultiple, 1), s.TypeID, isnull(ty.TypeName, ''), @Symbol, isnull(s.LeadTime, 0)
  FROM dbo.inv_sp s LEFT JOIN dbo.inv_uom u ON s.uomID = u.uomID LEFT JOIN dbo.inv_sp_ty ty ON s.TypeID = ty.TypeID
  WHERE s.ItemNumber = @ItemNumber
  ORDER BY PriceTypeID, MinQuantity
END
GO

CREATE PROCEDURE dbo.oe_insert_pos_trn
  @SalesRef nvarchar(255),
  @TrnTypeID int,
  @Paid decimal(19,5),
  @AccountID int,
  @UserID int,
  @CurrencyID int,
  @ConversionRate decimal(19,6)
AS
BEGIN
  SET NOCOUNT ON
  -- A payment taken with the order (cash sale), waiting to be posted to the bank.
  INSERT dbo.oe_pos_trn (SalesRef, TrnTypeID, Paid, AccountID, UserID, CurrencyID, ConversionRate, DateRaised, Posted)
  VALUES (@SalesRef, @TrnTypeID, @Paid, @AccountID, @UserID, @CurrencyID, @ConversionRate, getdate(), 0)
END
GO

CREATE PROCEDURE dbo.oe_insert_quo
  @AccountID int,
  @QNo nvarchar(255),
  @ShipMethodID int,
  @QName nvarchar(255),
  @StatusID tinyint,
  @tv decimal(19,5),
  @ConversionRate decimal(19,6),
  @SourceID tinyint,
  @CurrencyID int,
  @Converted bit
AS
BEGIN
  SET NOCOUNT ON
  INSERT dbo.oe_quo (AccountID, QNo, ShipMethodID, QName, StatusID, Value, ConversionRate, SourceID, CurrencyID, Converted, DateRaised, LastUpdated)
  VALUES (@AccountID, @QNo, @ShipMethodID, @QName, @StatusID, @tv, @ConversionRate, @SourceID, @CurrencyID, @Converted, getdate(), getdate())
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.oe_insert_wo
  @AccountID int,
  @UserID int,
  @ItemDiscount decimal(19,5),
  @ItemNumber varchar(50),
  @ItemOrderTypeID int,
  @ContractNo nvarchar(255),
  @OrderQty int,
  @UnitPrice decimal(19,5),
  @DateReq datetime2(2),
  @WorkOrder nvarchar(255),
  @ShipMethodID int,
  @AddressID int,
  @CustOrderRef nvarchar(255),
  @SalesOrderRef nvarchar(255),
  @ConversionRate decimal(19,6),
  @op tinyint,
  @SourceID tinyint,
  @uomID int,
  @uomMultiple decimal(19,5)
AS
BEGIN
  SET NOCOUNT ON
  -- One sales order line. Its WorkOrderID comes from pro_id; order policy 1 also opens the job
  -- that supplies it (same ID) unless the item is not stocked.
  DECLARE @WorkOrderID int
  INSERT dbo.pro_id (DateRaised) VALUES (getdate())
  SET @WorkOrderID = SCOPE_IDENTITY()
  INSERT dbo.oe_lns (WorkOrderID, WorkOrder, AccountID, UserID, ItemNumber, OrderTypeID, ContractNo, OrderQty, UnitPrice, ItemDiscount, DateReq,
    DateRaised, ShipMethodID, AddressID, CustOrderRef, SalesOrder, ConversionRate, SourceID, uomID, uomMultiple, StatusID, JobNoID, OrderSourceID,
    Disp, ShippedQty, StockOrderX, OrderPO, ArQty)
  VALUES (@WorkOrderID, @WorkOrder, @AccountID, @UserID, @ItemNumber, @ItemOrderTypeID, @ContractNo, @OrderQty, @UnitPrice, @ItemDiscount, @DateReq,
    getdate(), @ShipMethodID, @AddressID, @CustOrderRef, @SalesOrderRef, @ConversionRate, @SourceID, @uomID, @uomMultiple, 1, 0, 201, 0, 0, 0, @CustOrderRef, 0)
  IF @op = 1 AND EXISTS (SELECT 1 FROM dbo.inv_in WHERE ItemNumber = @ItemNumber AND isnull(NonStock, 0) = 0) BEGIN
    DECLARE @JobNoID int = @WorkOrderID, @Parent nvarchar(50) = isnull((SELECT Label FROM dbo.app_lbl_gen WHERE Code = 'PARENTSALEITEM'), 'SALES ORDER')
    EXEC dbo.int_add_jobno @WorkOrderID, @WorkOrder, @ItemNumber, @Parent, -1, 1, @DateReq, 201, @AccountID, 0, @OrderQty, @JobNoID OUTPUT
    UPDATE dbo.oe_lns SET JobNoID = @JobNoID WHERE WorkOrderID = @WorkOrderID
  END
END
GO

CREATE PROCEDURE dbo.oe_line_delete
  @WorkOrderID int
AS
BEGIN
  SET NOCOUNT ON
  -- Removes an open sales line: its reservations, pick lines and its job (with the job's
  -- components) go too; the line is kept in ar_lns_del.
  DECLARE @JobNoID int = (SELECT JobNoID FROM dbo.oe_lns WHERE WorkOrderID = @WorkOrderID)
  IF isnull(@JobNoID, 0) > 0 BEGIN
    EXEC dbo.int_inv_dereserve2 @JobNoID, 0, 0, -1
    DELETE dbo.pro_cur WHERE (JobNoID = @JobNoID OR ParentJobNoID = @JobNoID) AND isnull(ArQty, 0) = 0
  END
  DELETE dbo.sh_pk WHERE LineID = @WorkOrderID AND isnull(BomMode, 0) = 0
  INSERT dbo.ar_lns_del (ItemNumber, JobNo, OrderQty, DateRaised, DateReq, DelDate, BuildBuy, AccountID)
  SELECT ItemNumber, WorkOrder, OrderQty, DateRaised, DateReq, getdate(), 0, AccountID FROM dbo.oe_lns WHERE WorkOrderID = @WorkOrderID
  DELETE dbo.oe_lns WHERE WorkOrderID = @WorkOrderID
END
GO

CREATE PROCEDURE dbo.oe_line_update
  @WorkOrderID int,
  @RequiredDate datetime2(2),
  @OrderQty int,
  @CustOrderRef nvarchar(255),
  @UnitPrice decimal(19,5),
  @ItemDiscount decimal(19,5),
  @AckDate nvarchar(max),
  @ShipMethodID int,
  @StatusID int,
  @ContractNo nvarchar(255),
  @OrderTypeID int
AS
BEGIN
  SET NOCOUNT ON
  -- The current-orders grid marks its call 'lineupdatex' with quantity -1 and placeholders: it
  -- changes the acknowledged date only. The order line page sends the price as it shows it (per
  -- sale unit, in the customer's currency); it is stored as oe_insert_wo stores it.
  IF @CustOrderRef = 'lineupdatex' BEGIN
    UPDATE dbo.oe_lns SET AckDate = @AckDate WHERE WorkOrderID = @WorkOrderID
    RETURN
  END
  UPDATE dbo.oe_lns SET DateReq = @RequiredDate, OrderQty = @OrderQty, CustOrderRef = @CustOrderRef, OrderPO = @CustOrderRef,
    UnitPrice = @UnitPrice / CASE WHEN isnull(ConversionRate, 0) = 0 THEN 1 ELSE ConversionRate END / CASE WHEN isnull(uomMultiple, 0) = 0 THEN 1 ELSE uomMultiple END,
    ItemDiscount = @ItemDiscount, AckDate = @AckDate, ShipMethodID = @ShipMethodID, StatusID = @StatusID, ContractNo = @ContractNo,
    OrderTypeID = @OrderTypeID
  WHERE WorkOrderID = @WorkOrderID
  -- The job behind the line follows its date and quantity while nothing is received yet.
  UPDATE dbo.pro_cur SET DateReq = @RequiredDate, OrderQty = @OrderQty, OrQty = @OrderQty
  WHERE JobNoID = (SELECT JobNoID FROM dbo.oe_lns WHERE WorkOrderID = @WorkOrderID) AND OrderSourceID = 201 AND isnull(ArQty, 0) = 0
END
GO

CREATE PROCEDURE dbo.oe_quo_act_sum
  @WeekStart datetime2(2),
  @MonthStart datetime2(2),
  @YearStart datetime2(2),
  @YearEnd datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  SELECT
    (SELECT count(*) FROM dbo.oe_quo WHERE DateRaised BETWEEN @WeekStart AND @YearEnd) AS QuotesWeek,
    (SELECT count(*) FROM dbo.oe_quo WHERE DateRaised BETWEEN @MonthStart AND @YearEnd) AS QuotesMonth,
    (SELECT count(*) FROM dbo.oe_quo WHERE DateRaised BETWEEN @YearStart AND @YearEnd) AS QuotesYear,
    isnull((SELECT sum(Value) FROM dbo.oe_quo WHERE DateRaised BETWEEN @YearStart AND @YearEnd), 0) AS QuotesValueYear,
    (SELECT count(*) FROM dbo.oe_quo WHERE Converted = 1 AND DateRaised BETWEEN @YearStart AND @YearEnd) AS ConvertedYear
END
GO

CREATE PROCEDURE dbo.oe_quo_index_load
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @SourceID int,
  @AccountID int,
  @RecordID int
AS
BEGIN
  SET NOCOUNT ON
  -- Quotation headers. @SourceID carries the list asked for (Enum1.Quotations): one quotation when
  -- @RecordID is above 0, else 2 prospective (oe_quo.SourceID 2) and 3 customer (SourceID 1)
  -- quotations raised in the period, 4 one account's quotations, 5 and 6 the templates (SourceID 99).
  SELECT q.RecordID AS QuotationID, q.QName, q.QNo AS QuoNo, q.QNo AS [No], q.QName AS QuoName, q.QName AS [Name], q.DateRaised,
    q.AccountID, q.AccountID AS AccountNo, coalesce(a.AccountName, n.AccountName, '') AS Customer, q.StatusID, isnull(st.StatusName, '') AS [Status],
    q.Value, q.Value AS TotalValue, q.ShipMethodID, q.CurrencyID, isnull(cur.CurrencySymbol, '') AS CurrencySymbol, q.ConversionRate, q.SourceID, q.Converted,
    n.Contact, n.TelNo AS telNo, n.eMail, n.AddLine1, n.AddLine2, n.AddLine3, n.AddPostCode, n.AddCountry, n.RegionID, n.TaxLocationID, n.TypeID,
    coalesce(n.LastContacted, q.LastUpdated) AS Contacted
  FROM dbo.oe_quo q LEFT JOIN dbo.sl_acc a ON q.AccountID = a.AccountID LEFT JOIN dbo.oe_quo_nc n ON q.RecordID = n.RecordID
    LEFT JOIN dbo.pro_st st ON q.StatusID = st.StatusID LEFT JOIN dbo.cmp_cur cur ON q.CurrencyID = cur.CurrencyID
  WHERE (@RecordID > 0 AND q.RecordID = @RecordID)
     OR (isnull(@RecordID, 0) <= 0 AND (
          (@SourceID IN (1, 2) AND q.SourceID = 2 AND q.DateRaised BETWEEN @fromDate AND @tillDate)
       OR (@SourceID = 3 AND q.SourceID = 1 AND q.DateRaised BETWEEN @fromDate AND @tillDate)
       OR (@SourceID = 4 AND q.SourceID = 1 AND q.AccountID = @AccountID)
       OR (@SourceID IN (5, 6) AND q.SourceID = 99)))
  ORDER BY q.DateRaised DESC
END
GO

CREATE PROCEDURE dbo.oe_quo_itemsinsert
  @ItemNumber varchar(50),
  @UnitPrice decimal(19,5),
  @Quantity int,
  @RecordID int,
  @ItemDiscount decimal(19,5),
  @uomID int
AS
BEGIN
  SET NOCOUNT ON
  INSERT dbo.oe_quo_ln (RecordID, ItemNumber, UnitPrice, Quantity, ItemDiscount, uomID)
  VALUES (@RecordID, @ItemNumber, @UnitPrice, @Quantity, @ItemDiscount, @uomID)
END
GO

CREATE PROCEDURE dbo.oe_quo_itemsload
  @RecordID int
AS
BEGIN
  SET NOCOUNT ON
  -- A quotation's lines: prices in base currency and discounts as fractions, as stored (the
  -- screens convert and scale them).
  SELECT q.TransactionID, q.RecordID AS QuotationID, q.ItemNumber, q.ItemNumber AS ItemNo, isnull(i.ItemDesc, '') AS [Description], q.Quantity,
    q.UnitPrice, isnull(q.ItemDiscount, 0) AS ItemDiscount, q.uomID, isnull(u.uomDescription, '') AS Unit, isnull(u.uomMultiple, 1) AS uomMultiple
  FROM dbo.oe_quo_ln q LEFT JOIN dbo.inv_in i ON q.ItemNumber = i.ItemNumber LEFT JOIN dbo.inv_uom u ON q.uomID = u.uomID
  WHERE q.RecordID = @RecordID ORDER BY q.TransactionID
END
GO

CREATE PROCEDURE dbo.oe_quo_nc_insert
  @RecordID int,
  @CustomerName nvarchar(255),
  @email nvarchar(255),
  @TelNo nvarchar(255),
  @Contact nvarchar(255),
  @AddLine1 nvarchar(255),
  @AddLine2 nvarchar(255),
  @AddLine3 nvarchar(255),
  @AddPostCode nvarchar(255),
  @AddCountry nvarchar(255),
  @RegionID int,
  @TaxLocationID int,
  @TypeID int
AS
BEGIN
  SET NOCOUNT ON
  -- The prospect behind a quotation without an account.
  INSERT dbo.oe_quo_nc (RecordID, AccountName, eMail, TelNo, Contact, AddLine1, AddLine2, AddLine3, AddPostCode, AddCountry, RegionID, TaxLocationID, TypeID, DateRaised, LastContacted, Deleted)
  VALUES (@RecordID, @CustomerName, @email, @TelNo, @Contact, @AddLine1, @AddLine2, @AddLine3, @AddPostCode, @AddCountry, @RegionID, @TaxLocationID, @TypeID, getdate(), getdate(), 0)
END
GO

CREATE PROCEDURE dbo.oe_quo_nc_update
  @RecordID int,
  @LastContacted datetime2(2),
  @Delete int
AS
BEGIN
  SET NOCOUNT ON
  -- Records contact with a prospect, or on a customer's quotation (no oe_quo_nc row) in
  -- oe_quo.LastUpdated, which oe_quo_index_load returns as Contacted; @Delete 99 closes the quotation.
  UPDATE dbo.oe_quo_nc SET LastContacted = @LastContacted, Deleted = CASE WHEN @Delete = 99 THEN 1 ELSE isnull(Deleted, 0) END WHERE RecordID = @RecordID
  IF @@ROWCOUNT = 0 UPDATE dbo.oe_quo SET LastUpdated = @LastContacted WHERE RecordID = @RecordID
  IF @Delete = 99 UPDATE dbo.oe_quo SET StatusID = 13, LastUpdated = getdate() WHERE RecordID = @RecordID
END
GO

CREATE PROCEDURE dbo.oe_sp_act_sum
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Best sellers in the period by value.
  SELECT l.ItemNumber, i.ItemDesc AS [Description], sum(l.Disp) AS Quantity,
    sum(l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))) / CASE WHEN sum(l.Disp) = 0 THEN 1 ELSE sum(l.Disp) END AS UnitPrice,
    sum(l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))) AS Net
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
  WHERE l.DispDate BETWEEN @fromDate AND @tillDate
  GROUP BY l.ItemNumber, i.ItemDesc ORDER BY Net DESC
END
GO

CREATE PROCEDURE dbo.oe_sp_act_sum2
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Top sale prices: the items shipped in the period at each net unit price, dearest first.
  SELECT x.ItemNumber, i.ItemDesc AS [Description], sum(x.Disp) AS Quantity, x.UnitPrice, sum(x.Disp * x.UnitPrice) AS Net
  FROM (SELECT ItemNumber, Disp, UnitPrice * (1 - isnull(LineDiscount, 0)) AS UnitPrice FROM dbo.ar_oe_lns
        WHERE DispDate BETWEEN @fromDate AND @tillDate) x LEFT JOIN dbo.inv_in i ON x.ItemNumber = i.ItemNumber
  GROUP BY x.ItemNumber, i.ItemDesc, x.UnitPrice ORDER BY x.UnitPrice DESC, x.ItemNumber
END
GO

CREATE PROCEDURE dbo.pj_dlx_load
  @AccountID int,
  @AddressID int,
  @ShipMethodID int,
  @dsLine tinyint
AS
BEGIN
  SET NOCOUNT ON
  -- Received lines of a supplier not yet invoiced, for one delivery address and ship method;
  -- @dsLine 1 picks the lines delivered direct to a customer. Quantity and price are per purchase
  -- unit and the price in the supplier's currency, as the invoice totals it (updateReceiving divides
  -- it by uomMultiple again); ItemtaxCodeID is the item's own tax code at the supplier's tax location.
  SELECT l.TransactionID, l.JobNoID, l.JobNo AS [LineNo], l.ItemNumber, isnull(i.ItemDesc, '') AS [Description],
    convert(decimal(19,5), l.Rec / isnull(nullif(l.uomMultiple, 0), 1)) AS POQuantity,
    convert(decimal(19,5), l.UnitPrice * isnull(nullif(l.uomMultiple, 0), 1) * isnull(nullif(l.ConversionRate, 0), 1)) AS UnitPrice,
    isnull(l.PContractNo, '') AS ContractNo, l.ShipMethodID, l.AddressID, convert(tinyint, isnull(l.dsLine, 0)) AS dsLine, l.ConversionRate,
    isnull(nullif(l.uomMultiple, 0), 1) AS uomMultiple, l.DateCompleted AS DateReceived,
    isnull((SELECT TOP 1 tx.CodeID FROM dbo.inv_item_tx tx WHERE tx.ItemNumber = l.ItemNumber AND tx.LCodeID = a.LocCodeID), 0) AS ItemtaxCodeID
  FROM dbo.ar_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber LEFT JOIN dbo.pl_acc a ON l.SupplierID = a.AccountID
  WHERE l.SupplierID = @AccountID AND l.BuildBuy = 1 AND isnull(l.InvoiceID, 0) = 0 AND isnull(l.AddressID, 0) = @AddressID
    AND isnull(l.ShipMethodID, 0) = @ShipMethodID AND isnull(l.dsLine, 0) = @dsLine
  ORDER BY l.DateCompleted
END
GO

CREATE PROCEDURE dbo.pj_inv_insert
  @LedgerRecordID int,
  @AccountID int,
  @InvoiceNo nvarchar(255),
  @Net decimal(19,5),
  @Tax decimal(19,5),
  @Shipping decimal(19,5),
  @ConversionRate decimal(19,6),
  @CurrencyID int,
  @ShipAddressID int,
  @ShipMethodID int,
  @MultiRate tinyint,
  @dsAddress tinyint
AS
BEGIN
  SET NOCOUNT ON
  -- The page sends the totals in the account's currency; the row holds them in base currency (divided by the rate), as payments, copies
  -- and statements read them, multiplying by ConversionRate for the account's figure.
  DECLARE @rate decimal(19,6) = isnull(nullif(@ConversionRate, 0), 1)
  INSERT dbo.pj_jr_trn (LedgerRecordID, AccountID, InvoiceNo, Net, Tax, Shipping, ConversionRate, CurrencyID, ShipAddressID, ShipMethodID,
    MultiRate, dsAddress, DateRaised, Posted, Remaining, Discount)
  VALUES (@LedgerRecordID, @AccountID, @InvoiceNo, @Net / @rate, @Tax / @rate, @Shipping / @rate, @ConversionRate, @CurrencyID, @ShipAddressID, @ShipMethodID,
    @MultiRate, @dsAddress, getdate(), 0, (@Net + @Tax + @Shipping) / @rate, 0)
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.pj_lines_update
  @TransactionID int,
  @UnitPrice decimal(19,5),
  @InvoiceID int,
  @ShipMethodID int,
  @ConversionRate decimal(19,6),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Ties a received line to the supplier invoice with the price invoiced (status 21, invoiced),
  -- sent per base unit in the invoice's currency and stored in base currency.
  UPDATE dbo.ar_lns SET StatusID = 21, UnitPrice = @UnitPrice / isnull(nullif(@ConversionRate, 0), 1), InvoiceID = @InvoiceID, ShipMethodID = @ShipMethodID, ConversionRate = @ConversionRate,
    SupplierID = @AccountID
  WHERE TransactionID = @TransactionID
END
GO

CREATE PROCEDURE dbo.pj_os_index
AS
BEGIN
  SET NOCOUNT ON
  SELECT a.AccountID AS AccountNo, a.AccountName AS [Name], sum(t.Remaining) AS BalanceValue, a.BBalance AS GLBalance,
    a.CurrencyID, cur.CurrencySymbol, cur.ConversionRate, count(*) AS Invoices
  FROM dbo.pj_jr_trn t JOIN dbo.pl_acc a ON t.AccountID = a.AccountID LEFT JOIN dbo.cmp_cur cur ON a.CurrencyID = cur.CurrencyID
  WHERE t.Remaining <> 0
  GROUP BY a.AccountID, a.AccountName, a.BBalance, a.CurrencyID, cur.CurrencySymbol, cur.ConversionRate ORDER BY a.AccountID
END
GO

CREATE PROCEDURE dbo.pj_os_inv_load
  @AccountID int,
  @tillDays int
AS
BEGIN
  SET NOCOUNT ON
  -- Unpaid invoices of an account (of every account when @AccountID is 0), older than @tillDays
  -- days when it is above 0, with the tax code of a single-rate invoice (from its own tax rows,
  -- SourceID 2); then the account's credit notes not yet set against them.
  SELECT t.TransactionID, t.TransactionID AS InvoiceID, t.InvoiceNo, t.DateRaised AS [Date], datediff(day, t.DateRaised, getdate()) AS [Days],
    t.AccountID AS AccountNo, isnull(a.AccountName, '') AS [Name],
    t.Net + t.Tax + t.Shipping AS OriginalAmount, t.Remaining, convert(decimal(19,5), 0) AS Applied, convert(decimal(19,5), 0) AS Discount,
    t.Net, t.Tax, t.Shipping, t.ConversionRate, t.CurrencyID, t.MultiRate,
    isnull(x.TaxRate, 0) AS TaxRate, isnull(x.CodeID, 0) AS CodeID, isnull(x.LCodeID, 0) AS LCodeID
  FROM dbo.pj_jr_trn t LEFT JOIN dbo.pl_acc a ON t.AccountID = a.AccountID
    OUTER APPLY (SELECT TOP 1 tx.TaxRate, tx.CodeID, tx.LCodeID FROM dbo.pj_tx_trn tx WHERE tx.InvoiceID = t.TransactionID AND tx.SourceID = 2 ORDER BY tx.TransactionID) x
  WHERE (@AccountID = 0 OR t.AccountID = @AccountID) AND t.Remaining <> 0 AND (@tillDays <= 0 OR t.DateRaised <= dateadd(day, -@tillDays, getdate()))
  ORDER BY t.DateRaised
  SELECT r.TransactionID AS NoteID, r.Reference AS NoteNo, r.DateRaised AS [Date], r.Remaining AS rtnBalance, r.ConversionRate
  FROM dbo.pj_rj_trn r WHERE r.AccountID = @AccountID AND isnull(r.Remaining, 0) <> 0 ORDER BY r.DateRaised
END
GO

CREATE PROCEDURE dbo.pl_act_sum
  @todayFrom datetime2(2),
  @yesterdayFrom datetime2(2),
  @yesterdayTill datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  DECLARE @todayTill datetime2(2) = dateadd(second, -1, dateadd(day, 1, @todayFrom))
  SELECT
    isnull((SELECT sum(OrQty * UnitPrice) FROM dbo.pro_cur WHERE BuildBuy = 1), 0) AS PurchasingCommitments,
    isnull((SELECT sum(Rec * UnitPrice) FROM dbo.ar_lns WHERE BuildBuy = 1 AND isnull(InvoiceID, 0) = 0), 0) AS receivedNotInvoiced,
    (SELECT count(*) FROM dbo.ar_lns WHERE BuildBuy = 1 AND isnull(InvoiceID, 0) = 0) AS receivedNotInvoicedCount,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill), 0) AS PIJTodayVal,
    (SELECT count(*) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill) AS PIJTodayCount,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill), 0) AS PIJYesterdayVal,
    (SELECT count(*) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill) AS PIJYesterdayCount,
    (SELECT count(*) FROM dbo.pro_cur WHERE BuildBuy = 1 AND DateReq < @todayFrom) AS BackOrdersBuy
  SELECT
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_rj_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill), 0) AS NewReturnsValueToday,
    (SELECT count(*) FROM dbo.pj_rj_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill) AS NewReturnsCountToday,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_rj_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill), 0) AS NewReturnsValueYesterday,
    (SELECT count(*) FROM dbo.pj_rj_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill) AS NewReturnsCountYesterday,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill), 0) AS NewInvoicesValueToday,
    (SELECT count(*) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill) AS NewInvoicesCountToday,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill), 0) AS NewInvoicesValueYesterday,
    (SELECT count(*) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill) AS NewInvoicesCountYesterday
END
GO

CREATE PROCEDURE dbo.pl_attributes
AS
BEGIN
  SET NOCOUNT ON
  SELECT TypeID, TypeName AS [Type] FROM dbo.su_types ORDER BY TypeName
  SELECT convert(int, StatusID) AS StatusID, StatusName AS [Status] FROM dbo.pro_st WHERE Display = 1 ORDER BY StatusID
  SELECT RegionID, Region FROM dbo.cu_rg ORDER BY Region
END
GO

CREATE PROCEDURE dbo.pl_details_update
  @AccountID int,
  @AccountName nvarchar(255),
  @StatusID int,
  @TypeID int,
  @CreditLimit decimal(19,5),
  @ShipMethodID int,
  @TaxNo nvarchar(255),
  @LocCodeID int,
  @RegionID int,
  @Website nvarchar(255),
  @IsActive bit
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.pl_acc SET AccountName = @AccountName, StatusID = @StatusID, TypeID = @TypeID, CreditLimit = @CreditLimit,
    ShipMethodID = @ShipMethodID, TaxNo = @TaxNo, LocCodeID = @LocCodeID, RegionID = @RegionID, Website = @Website,
    IsActive = @IsActive, LastUpdated = getdate()
  WHERE AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.pl_inv_load
  @RecordID int
AS
BEGIN
  SET NOCOUNT ON
  -- One purchase invoice: its received lines (in purchase units; prices in base currency), its
  -- header, its own tax lines (SourceID 2: the tax table's InvoiceID also holds debit notes' own IDs
  -- and the invoice's payment-discount rows) and its ship-to address.
  SELECT l.JobNo AS [LineNo], l.ItemNumber, isnull(i.ItemDesc, '') AS [Description],
    convert(decimal(19,5), l.Rec / isnull(nullif(l.uomMultiple, 0), 1)) AS POQuantity, isnull(u.uomDescription, '') AS POUnit,
    convert(decimal(19,5), l.UnitPrice * isnull(nullif(l.uomMultiple, 0), 1)) AS POUnitPrice,
    convert(decimal(19,5), l.Rec * l.UnitPrice) AS LineTotal, isnull(l.PContractNo, '') AS ContractNo, isnull(l.DelNoteNo, '') AS IssueNo, l.JobNoID
  FROM dbo.ar_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber LEFT JOIN dbo.inv_uom u ON l.uomID = u.uomID
  WHERE l.InvoiceID = @RecordID ORDER BY l.TransactionID
  SELECT t.TransactionID AS InvoiceID, t.InvoiceNo, t.DateRaised AS InvoiceDate, t.AccountID, isnull(su.AccountName, '') AS AccountName, t.Net, t.Tax,
    t.Shipping, t.Net + t.Tax + t.Shipping AS OriginalAmount, t.Remaining, t.ConversionRate, t.CurrencyID, isnull(cur.CurrencySymbol, '') AS CurrencySymbol,
    isnull(t.ShipAddressID, 0) AS ShipAddressID, t.ShipMethodID, isnull(m.CodeDescription, '') AS ShipMethod, t.MultiRate, isnull(t.dsAddress, 0) AS dsAddress,
    isnull(t.Discount, 0) AS Discount, convert(decimal(19,5), 0) AS BadDebt, t.Posted, t.JournalNo
  FROM dbo.pj_jr_trn t LEFT JOIN dbo.pl_acc su ON t.AccountID = su.AccountID LEFT JOIN dbo.cmp_cur cur ON t.CurrencyID = cur.CurrencyID
    LEFT JOIN dbo.disp_methods m ON t.ShipMethodID = m.CodeID
  WHERE t.TransactionID = @RecordID
  SELECT x.CodeID AS TaxCodeID, x.LCodeID AS LocationCodeID, isnull(c.Code, '') AS TaxCode, x.TaxRate, x.Taxable, x.Tax
  FROM dbo.pj_tx_trn x LEFT JOIN dbo.cmp_code c ON x.CodeID = c.CodeID WHERE x.InvoiceID = @RecordID AND x.SourceID = 2 ORDER BY x.TransactionID
  SELECT a.AddressID, a.AccountID, a.TypeID, a.TypeName AS [Name], a.AddLine1 AS Street, a.AddLine2 AS Line2, a.AddLine3 AS Line3,
    a.AddPostCode AS PostCode, a.AddLine4 AS Country, a.TelNo, a.eMail, a.FaxNo, a.Contact, a.IsDefault, isnull(a.UseName, 0) AS UseName
  FROM dbo.pj_jr_trn t JOIN dbo.add_adr a ON a.AddressID = t.ShipAddressID WHERE t.TransactionID = @RecordID
END
GO

CREATE PROCEDURE dbo.pl_ledgerlog_load
  @AccountID int,
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- An account's statement: ledger lines with the balance; Debit, Credit, Jr and Balance are text,
  -- since the statement puts its brought-forward row ('' in each) on top and fills Balance itself.
  SELECT t.TransactionID, t.DateRaised AS [Date], isnull(ty.CodeName, '') AS [Type], isnull(t.Reference, '') AS [Description],
    convert(nvarchar(20), isnull(t.JournalNo, 0)) AS Jr,
    CASE WHEN t.Value < 0 THEN convert(nvarchar(30), convert(decimal(19,2), abs(t.Value))) ELSE '' END AS Debit,
    CASE WHEN t.Value > 0 THEN convert(nvarchar(30), convert(decimal(19,2), abs(t.Value))) ELSE '' END AS Credit,
    convert(nvarchar(50), '') AS Balance, t.Balance AS BalanceValue, t.Remaining, abs(t.Value) AS OriginalAmount, datediff(day, t.DateRaised, getdate()) AS [Days]
  FROM dbo.pl_trn t LEFT JOIN dbo.gl_trn_types ty ON t.TrnTypeID = ty.CodeID
  WHERE t.AccountID = @AccountID AND t.DateRaised BETWEEN @fromDate AND @tillDate
  ORDER BY t.DateRaised, t.TransactionID
  SELECT a.AccountID AS AccountNo, a.AccountName AS [Name], adr.Contact, adr.eMail, adr.TelNo, a.Balance AS BalanceValue
  FROM dbo.pl_acc a LEFT JOIN dbo.add_adr adr ON adr.AccountID = a.AccountID AND adr.SourceID = 2 AND adr.TypeID = 1
  WHERE a.AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.pl_ledgerPost
  @DateRaised datetime2(2),
  @AccountID int,
  @Reference nvarchar(255),
  @Amount decimal(19,5),
  @AmountB decimal(19,5),
  @DebitCredit varchar(255),
  @JournalNo int,
  @TrnTypeID int,
  @rValue decimal(19,5),
  @ConversionRate decimal(19,6)
AS
BEGIN
  SET NOCOUNT ON
  -- A credit raises what is owed to the supplier.
  DECLARE @sign int = CASE WHEN @DebitCredit = 'Credit' THEN 1 ELSE -1 END
  UPDATE dbo.pl_acc SET Balance = isnull(Balance, 0) + @sign * @Amount, BBalance = isnull(BBalance, 0) + @sign * @AmountB, LastUpdated = getdate()
  WHERE AccountID = @AccountID
  -- Balance is the running balance in the account's currency in date order (DateRaised, then TransactionID), as the statement and its
  -- brought-forward figure read it; a line dated before lines already held moves their Balance by its Value.
  DECLARE @Value decimal(19,5) = @sign * @Amount
  DECLARE @Balance decimal(19,5) = @Value + isnull((SELECT TOP 1 Balance FROM dbo.pl_trn WHERE AccountID = @AccountID AND DateRaised <= @DateRaised
    ORDER BY DateRaised DESC, TransactionID DESC), 0)
  UPDATE dbo.pl_trn SET Balance = Balance + @Value WHERE AccountID = @AccountID AND DateRaised > @DateRaised
  INSERT dbo.pl_trn (AccountID, DateRaised, Reference, Value, BValue, BBalance, JournalNo, TrnTypeID, Remaining, ConversionRate, Balance)
  SELECT @AccountID, @DateRaised, @Reference, @Value, @sign * @AmountB, Balance, @JournalNo, @TrnTypeID, @rValue, @ConversionRate, @Balance
  FROM dbo.pl_acc WHERE AccountID = @AccountID
  DECLARE @TransactionID int = SCOPE_IDENTITY()
  -- A Debit with an unapplied part (a payment on account, the rest of a return note) is held in pl_trn_rtn, in the account's
  -- currency, until it is set against invoices or refunded; rBalance is what the account holds there.
  IF @DebitCredit = 'Debit' AND @rValue > 0
    INSERT dbo.pl_trn_rtn (AccountID, Value, DateRaised, JrNo, ConversionRate, Reference, TrnTypeID)
    VALUES (@AccountID, @rValue, @DateRaised, @JournalNo, @ConversionRate, @Reference, @TrnTypeID)
  UPDATE dbo.pl_acc SET rBalance = isnull((SELECT sum(Value) FROM dbo.pl_trn_rtn WHERE AccountID = @AccountID), 0) WHERE AccountID = @AccountID
  SELECT @TransactionID
END
GO

CREATE PROCEDURE dbo.pl_record_insert
  @AccountName nvarchar(255),
  @TypeID int,
  @CurrencyID int,
  @StatusID int,
  @RegionID int,
  @ShipMethodID int,
  @LocCodeID int,
  @CreditLimit decimal(19,5),
  @TaxNo nvarchar(255),
  @Website nvarchar(255),
  @UserName nvarchar(255),
  @Password nvarchar(255)
AS
BEGIN
  SET NOCOUNT ON
  INSERT dbo.pl_acc (AccountName, TypeID, CurrencyID, StatusID, RegionID, ShipMethodID, LocCodeID, CreditLimit, TaxNo, Website,
    UserName, aPassWord, Balance, BBalance, rBalance, Discount, IsActive, DateRaised, LastUpdated, ConversionRate)
  VALUES (@AccountName, @TypeID, @CurrencyID, @StatusID, @RegionID, @ShipMethodID, @LocCodeID, @CreditLimit, @TaxNo, @Website,
    @UserName, @Password, 0, 0, 0, 0, 1, getdate(), getdate(), (SELECT ConversionRate FROM dbo.cmp_cur WHERE CurrencyID = @CurrencyID))
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.pl_rpt_dc
  @days int
AS
BEGIN
  SET NOCOUNT ON
  -- Debit control: suppliers whose oldest unpaid invoice is older than @days, then their invoices.
  -- The balance is in the supplier's currency, beside its symbol: each invoice's base Remaining times its rate.
  SELECT t.AccountID AS AccountNo, a.AccountName AS [Name], sum(t.Remaining * isnull(nullif(t.ConversionRate, 0), 1)) AS BalanceValue, min(t.DateRaised) AS Oldest, cur.CurrencySymbol
  FROM dbo.pj_jr_trn t JOIN dbo.pl_acc a ON t.AccountID = a.AccountID LEFT JOIN dbo.cmp_cur cur ON a.CurrencyID = cur.CurrencyID
  WHERE t.Remaining <> 0 AND t.DateRaised < dateadd(day, -@days, getdate())
  GROUP BY t.AccountID, a.AccountName, cur.CurrencySymbol ORDER BY t.AccountID
  SELECT t.AccountID AS AccountNo, t.InvoiceNo, t.DateRaised AS [Date], datediff(day, t.DateRaised, getdate()) AS [Days],
    t.Net + t.Tax + t.Shipping AS InvoiceValue, t.Remaining AS BalanceValue, t.TransactionID AS InvoiceID
  FROM dbo.pj_jr_trn t WHERE t.Remaining <> 0 AND t.DateRaised < dateadd(day, -@days, getdate())
  ORDER BY t.AccountID, t.DateRaised
END
GO

CREATE PROCEDURE dbo.plant_attributes_load
AS
BEGIN
  SET NOCOUNT ON
  -- Plant types, equipment types and the customers a consignment warehouse can belong to.
  SELECT PlantTypeID, PlantType FROM (VALUES (1, N'Warehouse'), (2, N'Production'), (3, N'Consignment Warehouse')) t (PlantTypeID, PlantType)
  SELECT CategoryID AS EquipTypeID, Category AS EquipType, ParentCategoryID FROM dbo.eq_ty ORDER BY Category
  SELECT AccountID, AccountName FROM dbo.sl_acc WHERE isnull(IsActive, 1) = 1 ORDER BY AccountName
END
GO

CREATE PROCEDURE dbo.plant_details
  @PlantID int
AS
BEGIN
  SET NOCOUNT ON
  SELECT p.PlantID, p.PlantName, p.Area, p.TypeID, p.TypeID AS PlantTypeID,
    CASE p.TypeID WHEN 1 THEN N'Warehouse' WHEN 2 THEN N'Production' WHEN 3 THEN N'Consignment Warehouse' ELSE N'' END AS PlantType,
    p.Notes, p.LabourRate, p.ExpenseRate, p.AccountID, isnull(a.AccountName, '') AS AccountName, p.LastUpdated, p.DateRaised,
    (SELECT count(DISTINCT Location) FROM dbo.inv_sf s WHERE s.WarehouseID = p.PlantID) AS LocationsCount,
    (SELECT count(*) FROM dbo.inv_sf s WHERE s.WarehouseID = p.PlantID) AS ItemLocationsCount
  FROM dbo.plant_description p LEFT JOIN dbo.sl_acc a ON p.AccountID = a.AccountID
  WHERE p.PlantID = @PlantID
END
GO

CREATE PROCEDURE dbo.plant_details_wrc_load
  @PlantID int
AS
BEGIN
  SET NOCOUNT ON
  -- The work centres (equipment) located at a plant.
  SELECT e.RecordID AS EquipID, e.TagNo, e.TagName, isnull(t.Category, '') AS EquipType, e.Location, e.ElapsedHrs, e.NetCost
  FROM dbo.eq_ref e JOIN dbo.plant_description p ON e.Location = p.PlantName LEFT JOIN dbo.eq_ty t ON e.TypeID = t.CategoryID
  WHERE p.PlantID = @PlantID ORDER BY e.TagNo
END
GO

CREATE PROCEDURE dbo.plant_index_insert
  @PlantName nvarchar(255),
  @Area nvarchar(255),
  @TypeID int,
  @Notes nvarchar(max),
  @LabourRate decimal(19,5),
  @ExpenseRate decimal(19,5),
  @ConsignmentCustomer int
AS
BEGIN
  SET NOCOUNT ON
  INSERT dbo.plant_description (PlantName, Area, TypeID, Notes, LabourRate, ExpenseRate, AccountID, DateRaised, LastUpdated)
  VALUES (@PlantName, @Area, @TypeID, @Notes, @LabourRate, @ExpenseRate, @ConsignmentCustomer, getdate(), getdate())
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.pln_act_sum
  @WeekStart datetime2(2),
  @MonthStart datetime2(2),
  @YearStart datetime2(2),
  @YearEnd datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Planning dashboard: jobs completed this week, month and year, and jobs open and late.
  SELECT
    isnull((SELECT sum(Rec) FROM dbo.ar_lns WHERE BuildBuy = 0 AND DateCompleted BETWEEN @WeekStart AND @YearEnd), 0) AS CompletedWeek,
    isnull((SELECT sum(Rec) FROM dbo.ar_lns WHERE BuildBuy = 0 AND DateCompleted BETWEEN @MonthStart AND @YearEnd), 0) AS CompletedMonth,
    isnull((SELECT sum(Rec) FROM dbo.ar_lns WHERE BuildBuy = 0 AND DateCompleted BETWEEN @YearStart AND @YearEnd), 0) AS CompletedYear,
    (SELECT count(*) FROM dbo.pro_cur WHERE BuildBuy = 0) AS OpenJobs,
    (SELECT count(*) FROM dbo.pro_cur WHERE BuildBuy = 0 AND DateReq < @YearEnd) AS LateJobs
END
GO

CREATE PROCEDURE dbo.pln_add_assywo
  @ItemNumber varchar(50),
  @OrderQty int,
  @ParentJobID int,
  @AssyQty int,
  @isOK int = NULL OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  -- Adds an item to an assembly job as a new component job; @isOK returns 99, or 0 when the
  -- assembly job does not exist.
  DECLARE @WorkOrderID int, @JobNo nvarchar(255), @DateReq datetime2(2), @CustomerID int, @Parent varchar(50), @ChildID int = 0
  SELECT @WorkOrderID = WorkOrderID, @JobNo = JobNo + '-' + convert(varchar(10), (SELECT count(*) + 1 FROM dbo.pro_cur c WHERE c.ParentJobNoID = @ParentJobID)),
    @DateReq = dateadd(day, -1, DateReq), @CustomerID = CustomerID, @Parent = ItemNumber
  FROM dbo.pro_cur WHERE JobNoID = @ParentJobID
  IF @Parent IS NULL BEGIN SET @isOK = 0 RETURN END
  EXEC dbo.int_add_jobno @WorkOrderID, @JobNo, @ItemNumber, @Parent, @ParentJobID, @AssyQty, @DateReq, 200, @CustomerID, 0, @OrderQty, @ChildID OUTPUT
  SET @isOK = 99
END
GO

CREATE PROCEDURE dbo.pln_assy_rmdr
AS
BEGIN
  SET NOCOUNT ON
  -- Orphan back orders: component jobs whose assembly job no longer exists.
  SELECT p.JobNoID, p.JobNo AS [LineNo], p.ItemNumber, i.ItemDesc, p.OrQty AS OnOrder, p.RQty + isnull(p.RInvQty, 0) AS Reserved,
    p.ParentItem, p.ParentJobNoID, isnull(p.CustomerID, 0) AS CustomerNo, p.DateReq AS [Required]
  FROM dbo.pro_cur p LEFT JOIN dbo.inv_in i ON p.ItemNumber = i.ItemNumber
  WHERE p.OrderSourceID = 200 AND NOT EXISTS (SELECT 1 FROM dbo.pro_cur x WHERE x.JobNoID = p.ParentJobNoID)
  ORDER BY p.JobNo
END
GO

CREATE PROCEDURE dbo.pln_batch_alloc_rem
  @JobNoID int
AS
BEGIN
  SET NOCOUNT ON
  -- Takes a job out of its production batch.
  DELETE dbo.pro_batch WHERE JobNoID = @JobNoID
  UPDATE dbo.pro_cur SET Batch = 0, BatchID = 0 WHERE JobNoID = @JobNoID
END
GO

CREATE PROCEDURE dbo.pln_inv_sa_rem
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- Releases every reservation held against an item.
  DECLARE @JobNoID int
  DECLARE c CURSOR LOCAL FAST_FORWARD FOR SELECT DISTINCT JobNoID FROM dbo.pln_resrv WHERE ItemNumber = @ItemNumber
  OPEN c
  FETCH NEXT FROM c INTO @JobNoID
  WHILE @@FETCH_STATUS = 0 BEGIN
    EXEC dbo.int_inv_dereserve2 @JobNoID, 0, 0, -1
    FETCH NEXT FROM c INTO @JobNoID
  END
  CLOSE c
  DEALLOCATE c
END
GO

CREATE PROCEDURE dbo.pln_job_status
  @JobNoID int,
  @NewStatusID tinyint
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.pro_cur SET StatusID = @NewStatusID WHERE JobNoID = @JobNoID
  UPDATE dbo.oe_lns SET StatusID = @NewStatusID WHERE JobNoID = @JobNoID
END
GO

CREATE PROCEDURE dbo.pln_job_unload
  @JobNoID int
AS
BEGIN
  SET NOCOUNT ON
  -- Takes a job off its printed order so it can be changed and printed again.
  UPDATE dbo.pro_cur SET OrderLoaded = 0, StatusID = 3 WHERE JobNoID = @JobNoID
END
GO

CREATE PROCEDURE dbo.pln_jobno_delete
  @JobNoID int
AS
BEGIN
  SET NOCOUNT ON
  -- Deletes an open job with its component jobs: reservations are released and the job is kept
  -- in ar_lns_del; a sales line it supplied is left without a job.
  DECLARE @jobs TABLE (JobNoID int)
  INSERT @jobs SELECT JobNoID FROM dbo.pro_cur WHERE JobNoID = @JobNoID OR ParentJobNoID = @JobNoID
  DECLARE @id int
  DECLARE c CURSOR LOCAL FAST_FORWARD FOR SELECT JobNoID FROM @jobs
  OPEN c
  FETCH NEXT FROM c INTO @id
  WHILE @@FETCH_STATUS = 0 BEGIN
    EXEC dbo.int_inv_dereserve2 @id, 0, 0, -1
    FETCH NEXT FROM c INTO @id
  END
  CLOSE c
  DEALLOCATE c
  INSERT dbo.ar_lns_del (ItemNumber, JobNo, OrderQty, DateRaised, DateReq, DelDate, BuildBuy, AccountID)
  SELECT ItemNumber, JobNo, OrderQty, DateRaised, DateReq, getdate(), BuildBuy, AccountID FROM dbo.pro_cur WHERE JobNoID IN (SELECT JobNoID FROM @jobs)
  DELETE dbo.pro_batch WHERE JobNoID IN (SELECT JobNoID FROM @jobs)
  DELETE dbo.pro_cur WHERE JobNoID IN (SELECT JobNoID FROM @jobs)
  UPDATE dbo.oe_lns SET JobNoID = 0 WHERE JobNoID = @JobNoID
END
GO

CREATE PROCEDURE dbo.pln_line_qtyupdate
  @JobNoID int,
  @NewQty int
AS
BEGIN
  SET NOCOUNT ON
  -- A new order quantity for a job; its components follow in proportion (AssyQty each).
  -- Returns 99, or 0 (what the order page reads as failure) when the quantity is below what was
  -- already received.
  IF @NewQty < isnull((SELECT ArQty FROM dbo.pro_cur WHERE JobNoID = @JobNoID), 0) BEGIN SELECT 0 RETURN END
  UPDATE dbo.pro_cur SET OrderQty = @NewQty, OrQty = @NewQty - isnull(ArQty, 0) WHERE JobNoID = @JobNoID
  UPDATE dbo.pro_cur SET OrderQty = @NewQty * isnull(AssyQty, 1), OrQty = @NewQty * isnull(AssyQty, 1) - isnull(ArQty, 0)
  WHERE ParentJobNoID = @JobNoID AND OrderSourceID = 200
  SELECT 99
END
GO

CREATE PROCEDURE dbo.pln_line_update
  @JobNoID int,
  @AckDate nvarchar(max),
  @StatusID tinyint,
  @BuildBuy tinyint,
  @reserveLine bit,
  @isBatch bit,
  @DateReq datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Updates a job; parameters left out (NULL) keep their value.
  UPDATE dbo.pro_cur SET AckDate = isnull(@AckDate, AckDate), StatusID = isnull(@StatusID, StatusID), BuildBuy = isnull(@BuildBuy, BuildBuy),
    reservLine = isnull(@reserveLine, reservLine), Batch = isnull(@isBatch, Batch), DateReq = isnull(@DateReq, DateReq)
  WHERE JobNoID = @JobNoID
END
GO

CREATE PROCEDURE dbo.pln_pro_rawmat_load
AS
BEGIN
  SET NOCOUNT ON
  -- Raw material demand: open component jobs per item against stock.
  SELECT p.ItemNumber, i.ItemDesc, sum(p.OrQty) AS Required, sum(isnull(p.RQty, 0) + isnull(p.RInvQty, 0)) AS Reserved,
    isnull((SELECT sum(LocStock) FROM dbo.inv_sf s WHERE s.ItemNumber = p.ItemNumber), 0) AS Stock
  FROM dbo.pro_cur p LEFT JOIN dbo.inv_in i ON p.ItemNumber = i.ItemNumber
  WHERE p.OrderSourceID = 200
  GROUP BY p.ItemNumber, i.ItemDesc ORDER BY p.ItemNumber
END
GO

CREATE PROCEDURE dbo.pln_resrv_lines_load
  @WorkOrderID int,
  @LinesFilter int,
  @Refresh bit
AS
BEGIN
  SET NOCOUNT ON
  -- The components to issue for an assembly order: its component jobs with their pick locations.
  -- @Refresh first gives each component without a pick line one at its reserved location, else
  -- at the location holding most; @LinesFilter 1 keeps the components that have a pick.
  IF @Refresh = 1
    INSERT dbo.sh_pk (ItemNumber, LineID, LocationID, OrderQty, PQty, RefNo, StatusID, BomMode, SerialID, LotID, DateRaised)
    SELECT p.ItemNumber, p.JobNoID, s.LocationID, p.OrQty, CASE WHEN s.Qty < p.OrQty THEN s.Qty ELSE p.OrQty END, p.JobNo, 35, 1, 0, s.LotID, getdate()
    FROM dbo.pro_cur p
      CROSS APPLY (SELECT TOP 1 f.LocationID, f.LotID,
                     isnull(f.LocStock, 0) + isnull((SELECT sum(v.Qty) FROM dbo.pln_resrv v WHERE v.JobNoID = p.JobNoID AND v.LocationID = f.LocationID), 0) AS Qty
                   FROM dbo.inv_sf f WHERE f.ItemNumber = p.ItemNumber AND f.LocationTypeID = 1
                   ORDER BY CASE WHEN EXISTS (SELECT 1 FROM dbo.pln_resrv v WHERE v.JobNoID = p.JobNoID AND v.LocationID = f.LocationID) THEN 0 ELSE 1 END,
                     f.LocStock DESC) s
    WHERE p.WorkOrderID = @WorkOrderID AND p.OrderSourceID = 200 AND s.Qty > 0
      AND NOT EXISTS (SELECT 1 FROM dbo.sh_pk k WHERE k.LineID = p.JobNoID AND k.BomMode = 1)
  SELECT p.JobNoID, p.WorkOrderID, p.JobNo AS [LineNo], p.ItemNumber, i.ItemDesc AS [Description], isnull(st.StatusName, '') AS [Status], p.OrQty, p.OrQty AS OnOrder, isnull(k.PQty, 0) AS Pick,
    isnull(k.RowID, 0) AS PickID, isnull(k.LocationID, 0) AS LocationID, isnull(f.Location, '') AS Location, isnull(w.PlantName, '') AS Warehouse,
    isnull(k.SerialID, 0) AS SerialID, isnull(ser.RecordNo, '') AS SerialNo, isnull(k.LotID, 0) AS LotID, isnull(lt.RecordNo, '') AS LotNo,
    isnull(i.SerReq, 0) AS SerReq, isnull(i.LotReq, 0) AS LotReq,
    convert(bit, CASE WHEN EXISTS (SELECT 1 FROM dbo.pln_resrv v WHERE v.JobNoID = p.JobNoID) THEN 1 ELSE 0 END) AS isReserved,
    p.OrderSourceID, isnull(p.uomMultiple, 1) AS uomMultiple, convert(varchar(50), len(p.JobNo) - len(replace(p.JobNo, '-', ''))) AS Depth
  FROM dbo.pro_cur p JOIN dbo.inv_in i ON p.ItemNumber = i.ItemNumber
    LEFT JOIN dbo.sh_pk k ON k.LineID = p.JobNoID AND k.BomMode = 1 LEFT JOIN dbo.inv_sf f ON k.LocationID = f.LocationID
    LEFT JOIN dbo.plant_description w ON f.WarehouseID = w.PlantID LEFT JOIN dbo.inv_ser ser ON k.SerialID = ser.RecordID
    LEFT JOIN dbo.inv_lt lt ON k.LotID = lt.RecordID LEFT JOIN dbo.pro_st st ON p.StatusID = st.StatusID
  WHERE p.WorkOrderID = @WorkOrderID AND p.OrderSourceID = 200 AND (isnull(@LinesFilter, 0) = 0 OR k.RowID IS NOT NULL)
  ORDER BY p.JobNo
END
GO

CREATE PROCEDURE dbo.po_line_update
  @JobNoID int,
  @OrderQty int,
  @AckDate nvarchar(max),
  @UnitPrice decimal(19,5),
  @AccountID int,
  @StatusID tinyint,
  @ContractNo nvarchar(255),
  @OrderLoaded bit,
  @uomID int,
  @DateReq datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- @UnitPrice is the price the purchase lines show, per @uomID in the supplier's currency; it is
  -- kept per base unit in base currency with the unit's multiple and the supplier's rate. A line
  -- without a supplier (@AccountID 0) shows and keeps its price as it is.
  DECLARE @multiple decimal(19,5) = isnull((SELECT nullif(uomMultiple, 0) FROM dbo.inv_uom WHERE uomID = @uomID), 1)
  DECLARE @rate decimal(19,6) = isnull((SELECT nullif(cur.ConversionRate, 0) FROM dbo.pl_acc a JOIN dbo.cmp_cur cur ON a.CurrencyID = cur.CurrencyID
                                        WHERE a.AccountID = @AccountID AND @AccountID > 0), 1)
  UPDATE dbo.pro_cur SET OrderQty = @OrderQty, OrQty = @OrderQty - isnull(ArQty, 0), AckDate = @AckDate,
    UnitPrice = CASE WHEN @AccountID > 0 THEN @UnitPrice / @multiple / @rate ELSE @UnitPrice END, uomMultiple = @multiple, ConversionRate = @rate,
    AccountID = @AccountID, SupplierID = @AccountID, StatusID = @StatusID, ContractNo = @ContractNo, OrderLoaded = @OrderLoaded,
    uomID = @uomID, DateReq = @DateReq
  WHERE JobNoID = @JobNoID
END
GO

CREATE PROCEDURE dbo.po_ordersvalue_index
  @ShowPrintedList bit,
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Outstanding purchase lines per supplier and delivery (address, ship method, drop-ship flag)
  -- with their value in base currency; @ShowPrintedList picks printed (1) or not yet printed (0)
  -- lines, @AccountID one supplier (0 all). Code is the delivery address's post code, as in the
  -- sales order list.
  SELECT p.AccountID AS AccountNo, isnull(a.AccountName, '') AS [Name], count(*) AS Lines,
    sum((p.OrQty - isnull(p.RInvQty, 0)) * p.UnitPrice) AS NetValue, convert(bit, isnull(a.IsActive, 1)) AS IsActive,
    isnull(p.AddressID, 0) AS AddressID, isnull(p.ShipMethodID, 0) AS ShipMethodID, isnull(p.dsLine, 0) AS dsLine,
    isnull(cur.CurrencySymbol, '') AS CurrencySymbol, isnull(m.CodeDescription, '') AS ShipMethod, isnull(adr.AddPostCode, '') AS Code
  FROM dbo.pro_cur p LEFT JOIN dbo.pl_acc a ON p.AccountID = a.AccountID LEFT JOIN dbo.cmp_cur cur ON a.CurrencyID = cur.CurrencyID
    LEFT JOIN dbo.disp_methods m ON p.ShipMethodID = m.CodeID LEFT JOIN dbo.add_adr adr ON p.AddressID = adr.AddressID
  WHERE p.BuildBuy = 1 AND isnull(p.StockOrderX, 0) = 0 AND isnull(p.OrderLoaded, 0) = @ShowPrintedList AND p.OrQty - isnull(p.RInvQty, 0) > 0
    AND (@AccountID = 0 OR p.AccountID = @AccountID)
  GROUP BY p.AccountID, a.AccountName, a.IsActive, p.AddressID, p.ShipMethodID, p.dsLine, cur.CurrencySymbol, m.CodeDescription, adr.AddPostCode
  ORDER BY p.AccountID
END
GO

CREATE PROCEDURE dbo.po_prtlines_update
  @JobNoID int,
  @OrderQty int,
  @AckDate nvarchar(max),
  @ShipMethodID int,
  @UnitPrice decimal(19,5),
  @AccountID int,
  @StatusID tinyint,
  @ContractNo nvarchar(255),
  @ConversionRate decimal(19,6),
  @uomID int,
  @AddressID int,
  @dsLine tinyint,
  @dsAccountID int,
  @DateReq datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- A purchase order line as printed: supplier, price, delivery and status set, marked loaded.
  -- @UnitPrice is the printed price per @uomID in the supplier's currency (@ConversionRate); it is
  -- kept per base unit in base currency with the unit's multiple.
  DECLARE @multiple decimal(19,5) = isnull((SELECT nullif(uomMultiple, 0) FROM dbo.inv_uom WHERE uomID = @uomID), 1)
  DECLARE @rate decimal(19,6) = isnull(nullif(@ConversionRate, 0), 1)
  UPDATE dbo.pro_cur SET OrderQty = @OrderQty, OrQty = @OrderQty - isnull(ArQty, 0), AckDate = @AckDate, ShipMethodID = @ShipMethodID,
    UnitPrice = @UnitPrice / @multiple / @rate, uomMultiple = @multiple, AccountID = @AccountID, SupplierID = @AccountID,
    StatusID = @StatusID, ContractNo = @ContractNo,
    ConversionRate = @rate, uomID = @uomID, AddressID = @AddressID, dsLine = @dsLine, dsAccountID = @dsAccountID, DateReq = @DateReq,
    OrderLoaded = 1
  WHERE JobNoID = @JobNoID
END
GO

CREATE PROCEDURE dbo.rec_ins
  @JobNoID int,
  @AdviceNoteNo nvarchar(255),
  @QtyReceived int,
  @LocationID int,
  @TransactionTypeID int,
  @rejectQty int,
  @LotID int,
  @SerialID int
AS
BEGIN
  SET NOCOUNT ON
  -- Receives @QtyReceived of a purchase or production job into @LocationID: a completed line in
  -- ar_lns, the stock credited at the job's unit cost (UnitPrice, already per base unit in base
  -- currency), and the job's open quantity reduced by the received and rejected quantities; a job
  -- with nothing left open is closed.
  DECLARE @ItemNumber varchar(50), @UnitValue decimal(19,5), @JobNo nvarchar(100)
  SELECT @ItemNumber = ItemNumber, @JobNo = JobNo, @UnitValue = isnull(UnitPrice, 0)
  FROM dbo.pro_cur WHERE JobNoID = @JobNoID
  IF @ItemNumber IS NULL RETURN
  IF @QtyReceived > 0 BEGIN
    INSERT dbo.ar_lns (JobNoID, WorkOrderID, StatusID, JobNo, ItemNumber, Rec, UnitPrice, DateRaised, DateCompleted, DateReq, ParentItem, ParentJobNoID,
      OrderQty, ConversionRate, BuildBuy, OrderSourceID, AckDate, SupplierID, CustomerID, PContractNo, AssyQty, LocationID, uomID, uomMultiple,
      AddressID, LotID, SerialID, DelNoteNo, ShipMethodID, dsLine, StockOrderX, bomKey, bomDepth)
    SELECT JobNoID, WorkOrderID, CASE WHEN BuildBuy = 1 THEN 20 ELSE 99 END, JobNo, ItemNumber, @QtyReceived, UnitPrice, DateRaised, getdate(), DateReq, ParentItem, ParentJobNoID,
      OrderQty, ConversionRate, BuildBuy, OrderSourceID, AckDate, SupplierID, CustomerID, ContractNo, AssyQty, @LocationID, uomID, uomMultiple,
      AddressID, @LotID, @SerialID, @AdviceNoteNo, ShipMethodID, dsLine, StockOrderX, bomKey, bomDepth
    FROM dbo.pro_cur WHERE JobNoID = @JobNoID
    IF @LocationID > 0 EXEC dbo.inv_dc @ItemNumber, 'Credit', @QtyReceived, @LocationID, @TransactionTypeID, @JobNo, @UnitValue, 0, @JobNoID
    IF @SerialID > 0 UPDATE dbo.inv_ser SET LocationID = @LocationID, StatusID = 34 WHERE RecordID = @SerialID
    IF @LotID > 0 UPDATE dbo.inv_sf SET LotID = @LotID WHERE LocationID = @LocationID
  END
  UPDATE dbo.pro_cur SET ArQty = isnull(ArQty, 0) + @QtyReceived, OrQty = isnull(OrQty, 0) - @QtyReceived - isnull(@rejectQty, 0)
  WHERE JobNoID = @JobNoID
  UPDATE dbo.oe_lns SET ArQty = isnull(ArQty, 0) + @QtyReceived WHERE JobNoID = @JobNoID
  DELETE dbo.pro_cur WHERE JobNoID = @JobNoID AND OrQty <= 0
END
GO

CREATE PROCEDURE dbo.rj_insert
  @LedgerRecordID int,
  @AccountID int,
  @Reference nvarchar(255),
  @Net decimal(19,5),
  @Tax decimal(19,5),
  @Shipping decimal(19,5),
  @Notes nvarchar(max),
  @Ledger int,
  @ConversionRate decimal(19,6),
  @CurrencyID int
AS
BEGIN
  SET NOCOUNT ON
  -- A return note: ledger 3 is a customer credit note, ledger 2 a supplier debit note. Its number (@Reference) is kept as Reference
  -- and as InvoiceNo, which the returns journal and the note copy read. The page sends the totals in the account's currency; the row
  -- holds them in base currency, as the note copy (multiplying by ConversionRate) and the returns journal transfer read them.
  DECLARE @rate decimal(19,6) = isnull(nullif(@ConversionRate, 0), 1)
  IF @Ledger = 3
    INSERT dbo.sj_rj_trn (LedgerRecordID, AccountID, Reference, Net, Tax, Shipping, Notes, ConversionRate, CurrencyID, DateRaised, Posted, Remaining, InvoiceNo)
    VALUES (@LedgerRecordID, @AccountID, @Reference, @Net / @rate, @Tax / @rate, @Shipping / @rate, @Notes, @ConversionRate, @CurrencyID, getdate(), 0,
      (@Net + @Tax + @Shipping) / @rate, @Reference)
  ELSE
    INSERT dbo.pj_rj_trn (LedgerRecordID, AccountID, Reference, Net, Tax, Shipping, Notes, ConversionRate, CurrencyID, DateRaised, Posted, Remaining, InvoiceNo)
    VALUES (@LedgerRecordID, @AccountID, @Reference, @Net / @rate, @Tax / @rate, @Shipping / @rate, @Notes, @ConversionRate, @CurrencyID, getdate(), 0,
      (@Net + @Tax + @Shipping) / @rate, @Reference)
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.rj_items_insert
  @Reference nvarchar(255),
  @AccountID int,
  @ItemNumber varchar(50),
  @Qty int,
  @Notes nvarchar(max),
  @Ledger int,
  @LocationID int,
  @TransactionTypeID int,
  @UnitPrice decimal(19,5),
  @InvoiceID int,
  @NoteID int,
  @ConversionRate decimal(19,6)
AS
BEGIN
  SET NOCOUNT ON
  -- One returned item: a customer return (ledger 3) goes back into stock at @LocationID, a
  -- return to a supplier (ledger 2) leaves it. InvoiceNo is the number of the invoice it came on
  -- ('' for none), which the note copy prints and links.
  IF @Ledger = 3 BEGIN
    INSERT dbo.sj_rj_inv (NoteID, InvoiceID, ItemNumber, Qty, UnitPrice, Notes, LocationID, ConversionRate, InvoiceNo)
    VALUES (@NoteID, @InvoiceID, @ItemNumber, @Qty, @UnitPrice, @Notes, @LocationID, @ConversionRate,
      isnull((SELECT InvoiceNo FROM dbo.sj_jr_trn WHERE TransactionID = @InvoiceID), ''))
    IF @LocationID > 0 EXEC dbo.inv_dc @ItemNumber, 'Credit', @Qty, @LocationID, @TransactionTypeID, @Reference, 0, 0, @NoteID
  END ELSE BEGIN
    INSERT dbo.pj_rj_inv (NoteID, InvoiceID, ItemNumber, Qty, UnitPrice, Notes, LocationID, ConversionRate, InvoiceNo)
    VALUES (@NoteID, @InvoiceID, @ItemNumber, @Qty, @UnitPrice, @Notes, @LocationID, @ConversionRate,
      isnull((SELECT InvoiceNo FROM dbo.pj_jr_trn WHERE TransactionID = @InvoiceID), ''))
    IF @LocationID > 0 EXEC dbo.inv_dc @ItemNumber, 'Debit', @Qty, @LocationID, @TransactionTypeID, @Reference, 0, 0, @NoteID
  END
END
GO

CREATE PROCEDURE dbo.rj_items_load
  @AccountID int,
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @Ledger tinyint,
  @Count bit
AS
BEGIN
  SET NOCOUNT ON
  -- Returned items of a ledger (3 customers, 2 suppliers) in the period; @Count sums them per item.
  -- Note lines hold prices in the account's currency: for one account they stay so, for every
  -- account (@AccountID 0) each is divided by its note's rate, giving base currency.
  IF @Count = 1 BEGIN
    SELECT x.ItemNumber, i.ItemDesc AS [Description], sum(x.Qty) AS Quantity,
      sum(x.Qty * x.UnitPrice / CASE WHEN @AccountID = 0 THEN isnull(nullif(x.ConversionRate, 0), 1) ELSE 1 END) AS Net
    FROM (SELECT n.ItemNumber, n.Qty, n.UnitPrice, n.ConversionRate, r.AccountID, r.DateRaised FROM dbo.sj_rj_inv n JOIN dbo.sj_rj_trn r ON n.NoteID = r.TransactionID WHERE @Ledger = 3
          UNION ALL SELECT n.ItemNumber, n.Qty, n.UnitPrice, n.ConversionRate, r.AccountID, r.DateRaised FROM dbo.pj_rj_inv n JOIN dbo.pj_rj_trn r ON n.NoteID = r.TransactionID WHERE @Ledger = 2) x
      LEFT JOIN dbo.inv_in i ON x.ItemNumber = i.ItemNumber
    WHERE x.DateRaised BETWEEN @fromDate AND @tillDate AND (@AccountID = 0 OR x.AccountID = @AccountID)
    GROUP BY x.ItemNumber, i.ItemDesc ORDER BY x.ItemNumber
    RETURN
  END
  SELECT x.DateRaised AS [Date], x.NoteID, x.NoteNo, x.AccountID AS AccountNo, x.ItemNumber, i.ItemDesc AS [Description], x.Qty AS Quantity,
    x.UnitPrice / CASE WHEN @AccountID = 0 THEN isnull(nullif(x.ConversionRate, 0), 1) ELSE 1 END AS UnitPrice,
    x.Qty * x.UnitPrice / CASE WHEN @AccountID = 0 THEN isnull(nullif(x.ConversionRate, 0), 1) ELSE 1 END AS Net, x.InvoiceID, x.Notes
  FROM (SELECT r.DateRaised, n.NoteID, r.Reference AS NoteNo, r.AccountID, n.ItemNumber, n.Qty, n.UnitPrice, n.ConversionRate, n.InvoiceID, n.Notes
        FROM dbo.sj_rj_inv n JOIN dbo.sj_rj_trn r ON n.NoteID = r.TransactionID WHERE @Ledger = 3
        UNION ALL SELECT r.DateRaised, n.NoteID, r.Reference, r.AccountID, n.ItemNumber, n.Qty, n.UnitPrice, n.ConversionRate, n.InvoiceID, n.Notes
        FROM dbo.pj_rj_inv n JOIN dbo.pj_rj_trn r ON n.NoteID = r.TransactionID WHERE @Ledger = 2) x
    LEFT JOIN dbo.inv_in i ON x.ItemNumber = i.ItemNumber
  WHERE x.DateRaised BETWEEN @fromDate AND @tillDate AND (@AccountID = 0 OR x.AccountID = @AccountID)
  ORDER BY x.DateRaised
END
GO

CREATE PROCEDURE dbo.rpt_bght_itemty
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Purchases received in the period by item category.
  SELECT isnull(t.Category, '') AS Category, sum(l.Rec) AS Quantity, sum(l.Rec * l.UnitPrice) AS Net
  FROM dbo.ar_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber LEFT JOIN dbo.inv_ty t ON i.CategoryID = t.CategoryID
  WHERE l.BuildBuy = 1 AND l.DateCompleted BETWEEN @DateFrom AND @DateTill AND (@AccountID = 0 OR l.SupplierID = @AccountID)
  GROUP BY t.Category ORDER BY t.Category
END
GO

CREATE PROCEDURE dbo.rpt_bght_load
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int,
  @StatusID tinyint,
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- Purchase lines received in the period, filtered by supplier, status and item when given,
  -- with the supplier invoice they went on, in purchase units (quantity and price). For one
  -- supplier, price and Net are in its currency (the line's base price times the invoice's rate),
  -- as the returns screen shows them with its symbol; for every supplier (@AccountID 0) they stay
  -- in base currency.
  SELECT l.DateCompleted AS [Date], l.JobNo AS [LineNo], l.SupplierID AS AccountNo, isnull(a.AccountName, '') AS [Name], l.ItemNumber,
    i.ItemDesc AS [Description], l.Rec / isnull(nullif(l.uomMultiple, 0), 1) AS Quantity,
    l.UnitPrice * isnull(nullif(l.uomMultiple, 0), 1) * CASE WHEN isnull(@AccountID, 0) = 0 THEN 1 ELSE isnull(nullif(l.ConversionRate, 0), 1) END AS UnitPrice,
    l.Rec * l.UnitPrice * CASE WHEN isnull(@AccountID, 0) = 0 THEN 1 ELSE isnull(nullif(l.ConversionRate, 0), 1) END AS Net, isnull(nullif(l.uomMultiple, 0), 1) AS uomMultiple, isnull(l.PContractNo, '') AS ContractNo,
    l.ConversionRate, isnull(t.InvoiceNo, '') AS InvoiceNo, l.DelNoteNo, l.JobNoID, l.InvoiceID
  FROM dbo.ar_lns l LEFT JOIN dbo.pl_acc a ON l.SupplierID = a.AccountID LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
    LEFT JOIN dbo.pj_jr_trn t ON l.InvoiceID = t.TransactionID
  WHERE l.BuildBuy = 1 AND l.DateCompleted BETWEEN @DateFrom AND @DateTill AND (isnull(@AccountID, 0) = 0 OR l.SupplierID = @AccountID)
    AND (isnull(@StatusID, 0) = 0 OR l.StatusID = @StatusID) AND (isnull(@ItemNumber, '') = '' OR l.ItemNumber = @ItemNumber)
  ORDER BY l.DateCompleted
END
GO

CREATE PROCEDURE dbo.rpt_bght_load2
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Top purchase prices: the items received in the period at each unit price, dearest first
  -- (one supplier when @AccountID is not 0).
  SELECT l.ItemNumber, isnull(i.ItemDesc, '') AS [Description], sum(l.Rec) AS Quantity, l.UnitPrice, sum(l.Rec * l.UnitPrice) AS Net
  FROM dbo.ar_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
  WHERE l.BuildBuy = 1 AND l.DateCompleted BETWEEN @DateFrom AND @DateTill AND (@AccountID = 0 OR l.SupplierID = @AccountID)
  GROUP BY l.ItemNumber, i.ItemDesc, l.UnitPrice ORDER BY l.UnitPrice DESC, l.ItemNumber
END
GO

CREATE PROCEDURE dbo.rpt_bght_load_ct
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- New orders printed: the printed purchase lines raised in the period, per item, with their open
  -- quantity and value (as the purchasing hub's printed chart counts them).
  SELECT p.ItemNumber, isnull(i.ItemDesc, '') AS [Description], sum(p.OrQty - isnull(p.RInvQty, 0)) AS Quantity,
    sum((p.OrQty - isnull(p.RInvQty, 0)) * p.UnitPrice) AS Net
  FROM dbo.pro_cur p LEFT JOIN dbo.inv_in i ON p.ItemNumber = i.ItemNumber
  WHERE p.BuildBuy = 1 AND p.OrderLoaded = 1 AND p.DateRaised BETWEEN @DateFrom AND @DateTill AND (@AccountID = 0 OR p.AccountID = @AccountID)
  GROUP BY p.ItemNumber, i.ItemDesc ORDER BY p.ItemNumber
END
GO

CREATE PROCEDURE dbo.rpt_bght_reg
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Purchase invoices of the period by supplier region.
  SELECT isnull(r.Region, '') AS Region, isnull(sum(t.Net), 0) AS Net, isnull(sum(t.Shipping), 0) AS Shipping, isnull(sum(t.Tax), 0) AS Tax
  FROM dbo.pj_jr_trn t JOIN dbo.pl_acc a ON t.AccountID = a.AccountID LEFT JOIN dbo.cu_rg r ON a.RegionID = r.RegionID
  WHERE t.DateRaised BETWEEN @DateFrom AND @DateTill AND (@AccountID = 0 OR t.AccountID = @AccountID)
  GROUP BY r.Region ORDER BY r.Region
END
GO

CREATE PROCEDURE dbo.rpt_comp_batch_load
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- Batched jobs completed in the period.
  SELECT l.BatchID, l.JobNoID, l.JobNo AS [LineNo], l.ItemNumber, i.ItemDesc AS [Description], l.Rec AS Quantity, l.DateCompleted AS [Date]
  FROM dbo.ar_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
  WHERE isnull(l.BatchID, 0) > 0 AND l.DateCompleted BETWEEN @fromDate AND @tillDate AND (isnull(@ItemNumber, '') = '' OR l.ItemNumber = @ItemNumber)
  ORDER BY l.BatchID, l.JobNo
END
GO

CREATE PROCEDURE dbo.rpt_desp_item
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Items shipped in the period, one row per item (one account when @AccountID is not 0).
  SELECT l.ItemNumber, i.ItemDesc AS [Description], sum(l.Disp) AS Quantity,
    sum(l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))) / CASE WHEN sum(l.Disp) = 0 THEN 1 ELSE sum(l.Disp) END AS UnitPrice,
    sum(l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))) AS Net
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
  WHERE l.DispDate BETWEEN @fromDate AND @tillDate AND (@AccountID = 0 OR l.AccountID = @AccountID)
  GROUP BY l.ItemNumber, i.ItemDesc ORDER BY l.ItemNumber
END
GO

CREATE PROCEDURE dbo.rpt_desp_itemty
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Shipped sales by item category.
  SELECT isnull(t.Category, '') AS Category, sum(l.Disp) AS Quantity, isnull(sum(l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))), 0) AS Net
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber LEFT JOIN dbo.inv_ty t ON i.CategoryID = t.CategoryID
  WHERE l.DispDate BETWEEN @DateFrom AND @DateTill AND (@AccountID = 0 OR l.AccountID = @AccountID)
  GROUP BY t.Category ORDER BY t.Category
END
GO

CREATE PROCEDURE dbo.rpt_desp_load
  @from datetime2(2),
  @till datetime2(2),
  @AccountID int,
  @StatusID tinyint,
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- Invoiced lines in the period (all of them invoiced, so StatusID 21 asks for every line), in
  -- units of sale (quantity and price), which the returns screen turns back into stock units. For
  -- one account, price and Net are in its currency (the line's base price times the invoice's
  -- rate), as the returns screen and the account's order history show them with its symbol; for
  -- every account (@AccountID 0) they stay in base currency.
  SELECT l.DispDate AS [Date], l.WorkOrder AS [LineNo], l.AccountID AS AccountNo, isnull(cu.AccountName, '') AS [Name], l.ItemNumber,
    i.ItemDesc AS [Description], l.Disp / isnull(nullif(l.uomMultiple, 0), 1) AS Quantity,
    l.UnitPrice * isnull(nullif(l.uomMultiple, 0), 1) * CASE WHEN isnull(@AccountID, 0) = 0 THEN 1 ELSE isnull(nullif(l.ConversionRate, 0), 1) END AS UnitPrice,
    isnull(l.LineDiscount, 0) AS Discount,
    l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0)) * CASE WHEN isnull(@AccountID, 0) = 0 THEN 1 ELSE isnull(nullif(l.ConversionRate, 0), 1) END AS Net,
    t.InvoiceNo, l.InvoiceID, l.WorkOrderID, l.StatusID,
    isnull(l.ContractNo, '') AS ContractNo, l.ConversionRate, isnull(nullif(l.uomMultiple, 0), 1) AS uomMultiple
  FROM dbo.ar_oe_lns l JOIN dbo.sj_jr_trn t ON l.InvoiceID = t.TransactionID LEFT JOIN dbo.sl_acc cu ON l.AccountID = cu.AccountID
    LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
  WHERE t.DateRaised BETWEEN @from AND @till AND (isnull(@AccountID, 0) = 0 OR l.AccountID = @AccountID)
    AND (isnull(@StatusID, 0) IN (0, 21) OR l.StatusID = @StatusID) AND (isnull(@ItemNumber, '') = '' OR l.ItemNumber = @ItemNumber)
  ORDER BY t.DateRaised, l.WorkOrder
END
GO

CREATE PROCEDURE dbo.rpt_desp_load2
  @from datetime2(2),
  @till datetime2(2),
  @AccountID int,
  @StatusID tinyint,
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- Credit notes (sales returns) in the period.
  SELECT r.DateRaised AS [Date], r.TransactionID AS NoteID, r.AccountID AS AccountNo, isnull(cu.AccountName, '') AS [Name],
    r.Net, r.Tax, r.Shipping, r.Net + r.Tax + r.Shipping AS Total
  FROM dbo.sj_rj_trn r LEFT JOIN dbo.sl_acc cu ON r.AccountID = cu.AccountID
  WHERE r.DateRaised BETWEEN @from AND @till AND (isnull(@AccountID, 0) = 0 OR r.AccountID = @AccountID)
  ORDER BY r.DateRaised
END
GO

CREATE PROCEDURE dbo.rpt_desp_load3
  @from datetime2(2),
  @till datetime2(2),
  @AccountID int,
  @StatusID tinyint,
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- Sales order lines shipped in the period, with their order type and value (LineValue, which
  -- the report totals by OrderType).
  SELECT l.WorkOrder AS [LineNo], isnull(l.DateShipped, l.DispDate) AS [Date], l.AccountID AS AccountNo, isnull(cu.AccountName, '') AS [Name],
    l.ItemNumber, isnull(i.ItemDesc, '') AS [Description], l.Disp AS Quantity, l.UnitPrice, isnull(l.LineDiscount, 0) AS Discount,
    isnull(ty.OrderType, '') AS OrderType, convert(decimal(19,5), l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))) AS LineValue,
    l.StatusID, l.WorkOrderID, l.uomMultiple
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.sl_acc cu ON l.AccountID = cu.AccountID LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
    LEFT JOIN dbo.oe_ty ty ON ty.OrderTypeID = isnull(l.OrderTypeID, l.LineTypeID)
  WHERE isnull(l.DateShipped, l.DispDate) BETWEEN @from AND @till AND (isnull(@AccountID, 0) = 0 OR l.AccountID = @AccountID)
    AND (isnull(@StatusID, 0) = 0 OR l.StatusID = @StatusID) AND (isnull(@ItemNumber, '') = '' OR l.ItemNumber = @ItemNumber)
  ORDER BY 2, 1
END
GO

CREATE PROCEDURE dbo.rpt_desp_reg
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Invoiced sales by customer region.
  SELECT isnull(r.Region, '') AS Region, isnull(sum(a.Net), 0) AS Net, isnull(sum(a.Shipping), 0) AS Shipping, isnull(sum(a.Tax), 0) AS Tax
  FROM dbo.sj_jr_trn a JOIN dbo.sl_acc cu ON a.AccountID = cu.AccountID LEFT JOIN dbo.cu_rg r ON cu.RegionID = r.RegionID
  WHERE a.DateRaised BETWEEN @DateFrom AND @DateTill AND (@AccountID = 0 OR a.AccountID = @AccountID)
  GROUP BY r.Region ORDER BY r.Region
END
GO

CREATE PROCEDURE dbo.rpt_desp_ty
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Shipped sales by order type.
  SELECT isnull(t.OrderType, '') AS OrderType, sum(l.Disp) AS Quantity, isnull(sum(l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))), 0) AS Net
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.oe_ty t ON l.LineTypeID = t.OrderTypeID
  WHERE l.DispDate BETWEEN @DateFrom AND @DateTill AND (@AccountID = 0 OR l.AccountID = @AccountID)
  GROUP BY t.OrderType ORDER BY t.OrderType
END
GO

CREATE PROCEDURE dbo.rpt_desp_us
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Shipped sales by the user who took the order.
  SELECT isnull(u.UserName, '') AS UserName, sum(l.Disp) AS Quantity, isnull(sum(l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))), 0) AS Net
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.us_users u ON l.UserID = u.UserID
  WHERE l.DispDate BETWEEN @DateFrom AND @DateTill AND (@AccountID = 0 OR l.AccountID = @AccountID)
  GROUP BY u.UserName ORDER BY u.UserName
END
GO

CREATE PROCEDURE dbo.rpt_gp_load
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Gross profit on the lines shipped in the period: sale value (NetSale) against average cost
  -- (DirectCost).
  SELECT l.DispDate AS [Date], l.WorkOrder AS [LineNo], l.AccountID AS AccountNo, l.ItemNumber, i.ItemDesc AS [Description], l.Disp AS Quantity,
    l.UnitPrice * (1 - isnull(l.LineDiscount, 0)) AS UnitPrice, isnull(i.AvgVal, 0) AS StandardCost,
    l.Disp * isnull(i.AvgVal, 0) AS DirectCost, l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0)) AS NetSale,
    l.Disp * (l.UnitPrice * (1 - isnull(l.LineDiscount, 0)) - isnull(i.AvgVal, 0)) AS GrossProfit,
    l.WorkOrderID, l.JobNoID
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
  WHERE l.DispDate BETWEEN @fromDate AND @tillDate AND (@AccountID = 0 OR l.AccountID = @AccountID)
  ORDER BY l.DispDate
END
GO

CREATE PROCEDURE dbo.rpt_oer_load_ct
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Sales order lines received per day.
  SELECT convert(date, d.DateRaised) AS [Date], count(*) AS Lines, sum(d.Value) AS Net
  FROM (SELECT DateRaised, AccountID, OrderQty * UnitPrice AS Value FROM dbo.oe_lns
        UNION ALL SELECT DateRaised, AccountID, OrderQty * UnitPrice FROM dbo.ar_oe_lns) d
  WHERE d.DateRaised BETWEEN @DateFrom AND @DateTill AND (@AccountID = 0 OR d.AccountID = @AccountID)
  GROUP BY convert(date, d.DateRaised) ORDER BY 1
END
GO

CREATE PROCEDURE dbo.rpt_pro_batch_load
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  -- Production batches raised in the period: each batched job with its batch.
  SELECT b.BatchID, p.JobNoID, p.JobNo AS [LineNo], p.ItemNumber, i.ItemDesc AS [Description], b.Qty AS Quantity, p.OrQty AS OnOrder,
    p.DateReq AS [Required], isnull(st.StatusName, '') AS [Status]
  FROM dbo.pro_batch b JOIN dbo.pro_cur p ON b.JobNoID = p.JobNoID LEFT JOIN dbo.inv_in i ON p.ItemNumber = i.ItemNumber
    LEFT JOIN dbo.pro_st st ON p.StatusID = st.StatusID
  WHERE p.DateRaised BETWEEN @fromDate AND @tillDate AND (isnull(@ItemNumber, '') = '' OR p.ItemNumber = @ItemNumber)
  ORDER BY b.BatchID, p.JobNo
END
GO

CREATE PROCEDURE dbo.rpt_receiving_items
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  -- Items received in the period (one supplier when @AccountID is not 0).
  SELECT l.ItemNumber, i.ItemDesc AS [Description], sum(l.Rec) AS Quantity,
    sum(l.Rec * l.UnitPrice) / CASE WHEN sum(l.Rec) = 0 THEN 1 ELSE sum(l.Rec) END AS UnitPrice, sum(l.Rec * l.UnitPrice) AS Net
  FROM dbo.ar_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber
  WHERE l.BuildBuy = 1 AND l.DateCompleted BETWEEN @fromDate AND @tillDate AND (@AccountID = 0 OR l.SupplierID = @AccountID)
  GROUP BY l.ItemNumber, i.ItemDesc ORDER BY l.ItemNumber
END
GO

CREATE PROCEDURE dbo.sh_act_sum
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Shipments in the period, then lines due and on pick lists.
  SELECT sh.DateRaised AS [Date], sh.RefNo AS ShipNo, sh.AccountID AS AccountNo, isnull(a.AccountName, '') AS Customer,
    isnull(m.CodeDescription, '') AS ShipMethod, sh.Lines, sh.Packs, sh.TrackNo AS TrackingNo, sh.AddressID, sh.RecordID, sh.StatusID AS TypeID
  FROM dbo.ar_oe_sh sh LEFT JOIN dbo.sl_acc a ON sh.AccountID = a.AccountID LEFT JOIN dbo.disp_methods m ON sh.MethodID = m.CodeID
  WHERE sh.DateRaised BETWEEN @fromDate AND @tillDate ORDER BY sh.DateRaised DESC
  SELECT (SELECT count(*) FROM dbo.oe_lns WHERE DateReq <= @tillDate) AS LinesDue,
    (SELECT count(*) FROM dbo.sh_pk WHERE StatusID = 35) AS PickLines
END
GO

CREATE PROCEDURE dbo.sh_new_detail
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @AccountID int,
  @ShipMethodID int,
  @AddressID int,
  @ForwardWindow int,
  @LinesFilter int,
  @Refresh bit
AS
BEGIN
  SET NOCOUNT ON
  -- The pick list of a customer: open sales lines due by @tillDate plus @ForwardWindow days (0 or
  -- less: any date, as the sales order list reads it), for one ship method and address (0 for
  -- any). @Refresh first rebuilds the pick lines: each line still without one gets a pick at the
  -- location holding most of the item. @LinesFilter 1 keeps the lines that have a pick. Picked,
  -- Ship and BarKey are the page's own columns and not returned. Then the sales orders of those
  -- lines (the screen's filter list), the ship-to address (@AddressID, else the account's default
  -- shipping address) and the account.
  DECLARE @till datetime2(2) = CASE WHEN @ForwardWindow > 0 THEN dateadd(day, @ForwardWindow, @tillDate) END
  IF @Refresh = 1 BEGIN
    INSERT dbo.sh_pk (ItemNumber, LineID, LocationID, OrderQty, PQty, RefNo, StatusID, BomMode, SerialID, LotID, DateRaised)
    SELECT l.ItemNumber, l.WorkOrderID, s.LocationID, l.OrderQty,
      CASE WHEN s.LocStock + isnull(r.Qty, 0) < l.OrderQty THEN s.LocStock + isnull(r.Qty, 0) ELSE l.OrderQty END,
      l.WorkOrder, 35, 0, 0, s.LotID, getdate()
    FROM dbo.oe_lns l
      CROSS APPLY (SELECT TOP 1 f.LocationID, isnull(f.LocStock, 0) AS LocStock, f.LotID FROM dbo.inv_sf f WHERE f.ItemNumber = l.ItemNumber AND f.LocationTypeID = 1
                   ORDER BY isnull(f.DefaultLoc, 0) DESC, f.LocStock DESC) s
      OUTER APPLY (SELECT sum(Qty) AS Qty FROM dbo.pln_resrv v WHERE v.JobNoID = l.JobNoID AND v.LocationID = s.LocationID) r
    WHERE l.AccountID = @AccountID AND (@till IS NULL OR l.DateReq <= @till) AND (@ShipMethodID = 0 OR l.ShipMethodID = @ShipMethodID)
      AND (@AddressID = 0 OR l.AddressID = @AddressID) AND s.LocStock + isnull(r.Qty, 0) > 0
      AND NOT EXISTS (SELECT 1 FROM dbo.sh_pk p WHERE p.LineID = l.WorkOrderID AND isnull(p.BomMode, 0) = 0)
    UPDATE l SET StatusID = 35 FROM dbo.oe_lns l WHERE EXISTS (SELECT 1 FROM dbo.sh_pk p WHERE p.LineID = l.WorkOrderID AND isnull(p.BomMode, 0) = 0 AND p.StatusID = 35)
  END
  SELECT l.WorkOrderID, l.WorkOrderID AS SalesOrderID, l.JobNoID, l.WorkOrder AS [LineNo], l.ItemNumber, i.ItemDesc AS [Description],
    l.OrderQty AS OnOrder, isnull(p.PQty, 0) AS Pick,
    isnull(p.LocationID, 0) AS LocationID, isnull(f.Location, '') AS Location, isnull(w.PlantName, '') AS Warehouse, isnull(p.RowID, 0) AS PickID,
    isnull(p.SerialID, 0) AS SerialID, isnull(ser.RecordNo, '') AS SerialNo, isnull(p.LotID, 0) AS LotID, isnull(lt.RecordNo, '') AS LotNo,
    isnull(i.SerReq, 0) AS SerReq, isnull(i.LotReq, 0) AS LotReq,
    convert(bit, CASE WHEN EXISTS (SELECT 1 FROM dbo.pln_resrv v WHERE v.JobNoID = l.JobNoID) THEN 1 ELSE 0 END) AS isReserved,
    l.StatusID, isnull(st.StatusName, '') AS [Status], isnull(l.uomMultiple, 1) AS uomMultiple, isnull(u.uomDescription, '') AS Unit,
    isnull(u.uomDescription, '') AS SaleUnit, 201 AS OrderSourceID, l.ShipMethodID, isnull(m.CodeDescription, '') AS ShipMethod,
    a.AccountName, isnull(i.nWeight, 0) * l.OrderQty AS NetWeight, isnull(i.gWeight, 0) * l.OrderQty AS GrossWeight,
    isnull(i.DimensionL, 0) * isnull(i.DimensionW, 0) * isnull(i.DimensionH, 0) * l.OrderQty AS Volume, l.AddressID
  FROM dbo.oe_lns l JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber LEFT JOIN dbo.sl_acc a ON l.AccountID = a.AccountID
    LEFT JOIN dbo.sh_pk p ON p.LineID = l.WorkOrderID AND isnull(p.BomMode, 0) = 0 LEFT JOIN dbo.inv_sf f ON p.LocationID = f.LocationID
    LEFT JOIN dbo.plant_description w ON f.WarehouseID = w.PlantID LEFT JOIN dbo.inv_ser ser ON p.SerialID = ser.RecordID
    LEFT JOIN dbo.inv_lt lt ON p.LotID = lt.RecordID LEFT JOIN dbo.pro_st st ON l.StatusID = st.StatusID
    LEFT JOIN dbo.inv_uom u ON l.uomID = u.uomID LEFT JOIN dbo.disp_methods m ON l.ShipMethodID = m.CodeID
  WHERE l.AccountID = @AccountID AND (@till IS NULL OR l.DateReq <= @till) AND (@ShipMethodID = 0 OR l.ShipMethodID = @ShipMethodID)
    AND (@AddressID = 0 OR l.AddressID = @AddressID) AND (isnull(@LinesFilter, 0) = 0 OR p.RowID IS NOT NULL)
  ORDER BY l.DateReq, l.WorkOrder
  SELECT DISTINCT isnull(l.SalesOrder, '') AS SalesOrderID
  FROM dbo.oe_lns l
  WHERE l.AccountID = @AccountID AND (@till IS NULL OR l.DateReq <= @till) AND (@ShipMethodID = 0 OR l.ShipMethodID = @ShipMethodID)
    AND (@AddressID = 0 OR l.AddressID = @AddressID)
  ORDER BY 1
  SELECT TOP 1 a.AddressID, a.AccountID, a.TypeID, a.TypeName AS [Name], a.AddLine1 AS Street, a.AddLine2 AS Line2, a.AddLine3 AS Line3,
    a.AddPostCode AS PostCode, a.AddLine4 AS Country, a.TelNo, a.eMail, a.FaxNo, a.Contact, a.IsDefault, isnull(a.UseName, 0) AS UseName
  FROM dbo.add_adr a
  WHERE (@AddressID > 0 AND a.AddressID = @AddressID) OR (isnull(@AddressID, 0) <= 0 AND a.AccountID = @AccountID AND a.SourceID = 3 AND a.TypeID = 4)
  ORDER BY a.IsDefault DESC, a.AddressID
  SELECT a.AccountID, a.AccountName FROM dbo.sl_acc a WHERE a.AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.sh_new_pack
  @AccountID int,
  @RefNo nvarchar(255),
  @MethodID int,
  @Charges decimal(19,5),
  @AddressID int,
  @Lines int,
  @StatusID tinyint,
  @NetWeight decimal(19,5),
  @GrossWeight decimal(19,5),
  @TrackNo nvarchar(255),
  @Packs int,
  @TypeGoods nvarchar(255),
  @ConversionRate decimal(19,6),
  @Pallets decimal(19,5),
  @TotalVolume decimal(19,5),
  @NetVolume decimal(19,5),
  @dsAddress bit
AS
BEGIN
  SET NOCOUNT ON
  INSERT dbo.ar_oe_sh (AccountID, RefNo, MethodID, Charges, AddressID, Lines, StatusID, NetWeight, GrossWeight, TrackNo, Packs, TypeGoods,
    ConversionRate, Pallets, TotalVolume, NetVolume, dsAddress, DateRaised, InvoiceID)
  VALUES (@AccountID, @RefNo, @MethodID, @Charges, @AddressID, @Lines, @StatusID, @NetWeight, @GrossWeight, @TrackNo, @Packs, @TypeGoods,
    @ConversionRate, @Pallets, @TotalVolume, @NetVolume, @dsAddress, getdate(), 0)
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.sh_pack_sj_update
  @RecordID int,
  @InvoiceID int,
  @Charges decimal(19,5),
  @ConversionRate decimal(19,6),
  @ShipMethodID int
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.ar_oe_sh SET InvoiceID = @InvoiceID, Charges = @Charges, ConversionRate = @ConversionRate, MethodID = @ShipMethodID
  WHERE RecordID = @RecordID
END
GO

CREATE PROCEDURE dbo.sh_pk_ser
  @RowID int
AS
BEGIN
  SET NOCOUNT ON
  -- Serialises a pick line: a pick of N units becomes N picks of one unit each at the same
  -- location, so that each unit can take its own serial number; the new picks start without one.
  DECLARE @n int = isnull((SELECT PQty FROM dbo.sh_pk WHERE RowID = @RowID), 0)
  WHILE @n > 1 BEGIN
    INSERT dbo.sh_pk (ItemNumber, LineID, LocationID, OrderQty, PQty, RefNo, StatusID, BomMode, SerialID, LotID, DateRaised)
    SELECT ItemNumber, LineID, LocationID, OrderQty, 1, RefNo, StatusID, BomMode, 0, LotID, getdate() FROM dbo.sh_pk WHERE RowID = @RowID
    SET @n = @n - 1
  END
  UPDATE dbo.sh_pk SET PQty = 1 WHERE RowID = @RowID AND PQty > 1
END
GO

CREATE PROCEDURE dbo.sh_update_loc
  @WorkOrderID int,
  @JobNoID int,
  @IssueQty int,
  @LocationID int,
  @ItemNumber varchar(50),
  @TransactionTypeID tinyint,
  @UserReference nvarchar(255),
  @PickID int,
  @SerialID int,
  @KeyID int
AS
BEGIN
  SET NOCOUNT ON
  -- Issues @IssueQty of an item from a location for a job or sales line: reserved stock of the
  -- job is used first, then free stock. The pick line goes and the movement is logged against the
  -- shipment or job (@KeyID). Negative locations are not stock and only pass. Returns 99, or 1
  -- when the location holds too little.
  IF @LocationID < 0 BEGIN
    DELETE dbo.sh_pk WHERE RowID = @PickID
    SELECT 99 RETURN
  END
  DECLARE @reserved int = isnull((SELECT sum(Qty) FROM dbo.pln_resrv WHERE JobNoID = @JobNoID AND LocationID = @LocationID), 0)
  DECLARE @fromReserved int = CASE WHEN @reserved >= @IssueQty THEN @IssueQty ELSE @reserved END
  IF isnull((SELECT LocStock FROM dbo.inv_sf WHERE LocationID = @LocationID), 0) < @IssueQty - @fromReserved BEGIN SELECT 1 RETURN END
  IF @fromReserved > 0 EXEC dbo.int_inv_dereserve2 @JobNoID, 0, @LocationID, @fromReserved
  UPDATE dbo.inv_sf SET LocStock = LocStock - @IssueQty, LastUpdated = getdate() WHERE LocationID = @LocationID
  INSERT dbo.ar_inv_mov (ItemNumber, Qty, LocationID, TypeID, Reference, KeyID, LotID, DateLogged)
  SELECT @ItemNumber, -@IssueQty, @LocationID, @TransactionTypeID, @UserReference, @KeyID, LotID, getdate() FROM dbo.inv_sf WHERE LocationID = @LocationID
  IF @SerialID > 0 UPDATE dbo.inv_ser SET StatusID = 13, OnPick = 0, LocationID = -4 WHERE RecordID = @SerialID
  DELETE dbo.sh_pk WHERE RowID = @PickID
  SELECT 99
END
GO

CREATE PROCEDURE dbo.sh_update_oe
  @WorkOrderID int,
  @MethodID int,
  @Qty int,
  @StatusID tinyint,
  @RefID int,
  @LocationID int,
  @LotID int,
  @AddressID int,
  @SerialID int,
  @dsAddress bit
AS
BEGIN
  SET NOCOUNT ON
  -- Records a shipped (or issued) quantity against a sales line: a dispatched line in ar_oe_lns;
  -- the open line shrinks and goes once complete. Returns 99, or 1 when the line is not open.
  IF NOT EXISTS (SELECT 1 FROM dbo.oe_lns WHERE WorkOrderID = @WorkOrderID) BEGIN SELECT 1 RETURN END
  INSERT dbo.ar_oe_lns (WorkOrderID, WorkOrder, SalesOrder, AccountID, UserID, ItemNumber, LineTypeID, ContractNo, OrderQty, Disp, UnitPrice,
    LineDiscount, DateReq, DateRaised, DispDate, DateShipped, StatusID, DispMethodID, IssueID, LocationID, LotID, SerialID, AddressID, dsAddress,
    ConversionRate, JobNoID, SourceID, uomID, uomMultiple, uomIDSKU, AckDate, OrderPO, InvoiceID, CustOrderRef)
  SELECT WorkOrderID, WorkOrder, SalesOrder, AccountID, UserID, ItemNumber, OrderTypeID, ContractNo, OrderQty, @Qty, UnitPrice,
    ItemDiscount, DateReq, DateRaised, getdate(), getdate(), @StatusID, @MethodID, @RefID, @LocationID, @LotID, @SerialID, @AddressID, @dsAddress,
    ConversionRate, JobNoID, SourceID, uomID, uomMultiple, uomID, AckDate, CustOrderRef, 0, CustOrderRef
  FROM dbo.oe_lns WHERE WorkOrderID = @WorkOrderID
  UPDATE dbo.oe_lns SET OrderQty = OrderQty - @Qty, ShippedQty = isnull(ShippedQty, 0) + @Qty, StatusID = 3 WHERE WorkOrderID = @WorkOrderID
  DECLARE @JobNoID int = (SELECT JobNoID FROM dbo.oe_lns WHERE WorkOrderID = @WorkOrderID AND OrderQty <= 0)
  IF @JobNoID IS NOT NULL BEGIN
    IF @JobNoID > 0 BEGIN
      EXEC dbo.int_inv_dereserve2 @JobNoID, 0, 0, -1
      DELETE dbo.pro_cur WHERE JobNoID = @JobNoID AND OrderSourceID = 201
    END
    DELETE dbo.oe_lns WHERE WorkOrderID = @WorkOrderID
  END
  SELECT 99
END
GO

CREATE PROCEDURE dbo.sj_inv_insert
  @LedgerRecordID int,
  @AccountID int,
  @InvoiceNo nvarchar(255),
  @Net decimal(19,5),
  @Shipping decimal(19,5),
  @ConversionRate decimal(19,6),
  @CurrencyID int,
  @Tax decimal(19,5),
  @ShipAddressID int,
  @ShipMethodID int,
  @MultiRate tinyint,
  @dsAddress bit
AS
BEGIN
  SET NOCOUNT ON
  -- A sales invoice journal row, open for its whole value until paid. The page sends the totals in the account's currency; the row
  -- holds them in base currency (divided by the rate), as payments, copies and statements read them, multiplying by ConversionRate.
  DECLARE @rate decimal(19,6) = isnull(nullif(@ConversionRate, 0), 1)
  INSERT dbo.sj_jr_trn (LedgerRecordID, AccountID, InvoiceNo, Net, Shipping, Tax, ConversionRate, CurrencyID, ShipAddressID, ShipMethodID,
    MultiRate, dsAddress, DateRaised, Posted, Remaining, Discount, BadValue)
  VALUES (@LedgerRecordID, @AccountID, @InvoiceNo, @Net / @rate, @Shipping / @rate, @Tax / @rate, @ConversionRate, @CurrencyID, @ShipAddressID, @ShipMethodID,
    @MultiRate, @dsAddress, getdate(), 0, (@Net + @Tax + @Shipping) / @rate, 0, 0)
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.sj_inv_update
  @TransactionID int,
  @UnitPrice decimal(19,5),
  @ItemDiscount decimal(19,5),
  @InvoiceID int,
  @ConversionRate decimal(19,6),
  @ShipMethodID int
AS
BEGIN
  SET NOCOUNT ON
  -- Ties a shipped line to its invoice with the price and discount invoiced (status 21, invoiced). The invoice page sends the price it
  -- showed, per unit of sale in the account's currency (loadShippingRefDetails); the line keeps it in base currency per stock unit, as
  -- sl_inv_load and the despatch reports read it.
  UPDATE dbo.ar_oe_lns SET StatusID = 21, UnitPrice = @UnitPrice / (isnull(nullif(@ConversionRate, 0), 1) * isnull(nullif(uomMultiple, 0), 1)),
    LineDiscount = @ItemDiscount, InvoiceID = @InvoiceID, ConversionRate = @ConversionRate,
    DispMethodID = CASE WHEN DispMethodID < 0 THEN DispMethodID ELSE @ShipMethodID END
  WHERE TransactionID = @TransactionID
END
GO

CREATE PROCEDURE dbo.sj_os_index
AS
BEGIN
  SET NOCOUNT ON
  -- Customers with unpaid invoices.
  SELECT a.AccountID AS AccountNo, a.AccountName AS [Name], sum(t.Remaining) AS BalanceValue, a.BBalance AS GLBalance,
    a.CurrencyID, cur.CurrencySymbol, cur.ConversionRate, count(*) AS Invoices
  FROM dbo.sj_jr_trn t JOIN dbo.sl_acc a ON t.AccountID = a.AccountID LEFT JOIN dbo.cmp_cur cur ON a.CurrencyID = cur.CurrencyID
  WHERE t.Remaining <> 0
  GROUP BY a.AccountID, a.AccountName, a.BBalance, a.CurrencyID, cur.CurrencySymbol, cur.ConversionRate ORDER BY a.AccountID
END
GO

CREATE PROCEDURE dbo.sj_os_inv_load
  @AccountID int,
  @tillDays int
AS
BEGIN
  SET NOCOUNT ON
  -- Unpaid invoices of an account (of every account when @AccountID is 0), older than @tillDays
  -- days when it is above 0, with the tax code of a single-rate invoice (from its own tax rows,
  -- SourceID 3); then the account's credit notes not yet set against them.
  SELECT t.TransactionID, t.TransactionID AS InvoiceID, t.InvoiceNo, t.DateRaised AS [Date], datediff(day, t.DateRaised, getdate()) AS [Days],
    t.AccountID AS AccountNo, isnull(a.AccountName, '') AS [Name],
    t.Net + t.Tax + t.Shipping AS OriginalAmount, t.Remaining, convert(decimal(19,5), 0) AS Applied, convert(decimal(19,5), 0) AS Discount,
    t.Net, t.Tax, t.Shipping, t.ConversionRate, t.CurrencyID, t.MultiRate,
    isnull(x.TaxRate, 0) AS TaxRate, isnull(x.CodeID, 0) AS CodeID, isnull(x.LCodeID, 0) AS LCodeID
  FROM dbo.sj_jr_trn t LEFT JOIN dbo.sl_acc a ON t.AccountID = a.AccountID
    OUTER APPLY (SELECT TOP 1 tx.TaxRate, tx.CodeID, tx.LCodeID FROM dbo.sj_tx_trn tx WHERE tx.InvoiceID = t.TransactionID AND tx.SourceID = 3 ORDER BY tx.TransactionID) x
  WHERE (@AccountID = 0 OR t.AccountID = @AccountID) AND t.Remaining <> 0 AND (@tillDays <= 0 OR t.DateRaised <= dateadd(day, -@tillDays, getdate()))
  ORDER BY t.DateRaised
  SELECT r.TransactionID AS NoteID, r.Reference AS NoteNo, r.DateRaised AS [Date], r.Remaining AS rtnBalance, r.ConversionRate
  FROM dbo.sj_rj_trn r WHERE r.AccountID = @AccountID AND isnull(r.Remaining, 0) <> 0 ORDER BY r.DateRaised
END
GO

CREATE PROCEDURE dbo.sl_act_sum
  @todayFrom datetime2(2),
  @yesterdayFrom datetime2(2),
  @yesterdayTill datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  DECLARE @todayTill datetime2(2) = dateadd(second, -1, dateadd(day, 1, @todayFrom))
  SELECT
    isnull((SELECT sum(Value) FROM dbo.sl_trn WHERE Value > 0 AND DateRaised BETWEEN @todayFrom AND @todayTill), 0) AS ReceiptsToday,
    isnull((SELECT sum(Value) FROM dbo.sl_trn WHERE Value > 0 AND DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill), 0) AS ReceiptsYesterday,
    (SELECT count(*) FROM dbo.ar_oe_sh WHERE isnull(InvoiceID, 0) = 0) AS ShipmentsNotInvoiced,
    isnull((SELECT sum(Disp * UnitPrice * (1 - isnull(LineDiscount, 0))) FROM dbo.ar_oe_lns WHERE isnull(InvoiceID, 0) = 0), 0) AS IssuedNotInvoiced
  SELECT
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.sj_rj_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill), 0) AS NewReturnsValueToday,
    (SELECT count(*) FROM dbo.sj_rj_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill) AS NewReturnsCountToday,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.sj_rj_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill), 0) AS NewReturnsValueYesterday,
    (SELECT count(*) FROM dbo.sj_rj_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill) AS NewReturnsCountYesterday,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill), 0) AS NewInvoicesValueToday,
    (SELECT count(*) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @todayFrom AND @todayTill) AS NewInvoicesCountToday,
    isnull((SELECT sum(Net + Tax + Shipping) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill), 0) AS NewInvoicesValueYesterday,
    (SELECT count(*) FROM dbo.sj_jr_trn WHERE DateRaised BETWEEN @yesterdayFrom AND @yesterdayTill) AS NewInvoicesCountYesterday
END
GO

CREATE PROCEDURE dbo.sl_inv_load
  @RecordID int
AS
BEGIN
  SET NOCOUNT ON
  -- One sales invoice: its lines (shown column by column; prices in base currency per unit of
  -- sale, discount as a fraction), its header, its own tax lines (SourceID 3: the tax table's
  -- InvoiceID also holds credit notes' own IDs and the invoice's payment-discount and bad-debt rows)
  -- and its ship-to address.
  SELECT l.WorkOrder AS [LineNo], l.ItemNumber, isnull(i.ItemDesc, '') AS [Description],
    convert(int, l.Disp / isnull(nullif(l.uomMultiple, 0), 1)) AS Quantity, isnull(u.uomDescription, '') AS Unit,
    convert(decimal(19,5), l.UnitPrice * isnull(nullif(l.uomMultiple, 0), 1)) AS UnitPrice, isnull(l.LineDiscount, 0) AS LineDiscount,
    convert(decimal(19,5), l.Disp * l.UnitPrice * (1 - isnull(l.LineDiscount, 0))) AS LineTotal,
    isnull(l.ContractNo, '') AS ContractNo, isnull(l.OrderPO, '') AS OrderPO, isnull(sh.RefNo, '') AS IssueNo, l.WorkOrderID, l.JobNoID
  FROM dbo.ar_oe_lns l LEFT JOIN dbo.inv_in i ON l.ItemNumber = i.ItemNumber LEFT JOIN dbo.ar_oe_sh sh ON l.IssueID = sh.RecordID
    LEFT JOIN dbo.inv_uom u ON l.uomID = u.uomID
  WHERE l.InvoiceID = @RecordID ORDER BY l.IssueID, l.TransactionID
  SELECT t.TransactionID AS InvoiceID, t.InvoiceNo, t.DateRaised AS InvoiceDate, t.AccountID, isnull(cu.AccountName, '') AS AccountName, t.Net, t.Tax,
    t.Shipping, t.Net + t.Tax + t.Shipping AS OriginalAmount, t.Remaining, t.ConversionRate, t.CurrencyID, isnull(cur.CurrencySymbol, '') AS CurrencySymbol,
    isnull(t.ShipAddressID, 0) AS ShipAddressID, t.ShipMethodID, isnull(m.CodeDescription, '') AS ShipMethod, t.MultiRate, isnull(t.dsAddress, 0) AS dsAddress,
    isnull(t.Discount, 0) AS Discount, isnull(t.BadValue, 0) AS BadDebt, t.Posted, t.JournalNo
  FROM dbo.sj_jr_trn t LEFT JOIN dbo.sl_acc cu ON t.AccountID = cu.AccountID LEFT JOIN dbo.cmp_cur cur ON t.CurrencyID = cur.CurrencyID
    LEFT JOIN dbo.disp_methods m ON t.ShipMethodID = m.CodeID
  WHERE t.TransactionID = @RecordID
  SELECT x.CodeID AS TaxCodeID, x.LCodeID AS LocationCodeID, isnull(c.Code, '') AS TaxCode, x.TaxRate, x.Taxable, x.Tax
  FROM dbo.sj_tx_trn x LEFT JOIN dbo.cmp_code c ON x.CodeID = c.CodeID WHERE x.InvoiceID = @RecordID AND x.SourceID = 3 ORDER BY x.TransactionID
  SELECT a.AddressID, a.AccountID, a.TypeID, a.TypeName AS [Name], a.AddLine1 AS Street, a.AddLine2 AS Line2, a.AddLine3 AS Line3,
    a.AddPostCode AS PostCode, a.AddLine4 AS Country, a.TelNo, a.eMail, a.FaxNo, a.Contact, a.IsDefault, isnull(a.UseName, 0) AS UseName
  FROM dbo.sj_jr_trn t JOIN dbo.add_adr a ON a.AddressID = t.ShipAddressID WHERE t.TransactionID = @RecordID
END
GO

CREATE PROCEDURE dbo.sl_ledgerlog_load
  @AccountID int,
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- An account's statement: ledger lines with the balance; Debit, Credit, Jr and Balance are text,
  -- since the statement puts its brought-forward row ('' in each) on top and fills Balance itself.
  SELECT t.TransactionID, t.DateRaised AS [Date], isnull(ty.CodeName, '') AS [Type], isnull(t.Reference, '') AS [Description],
    convert(nvarchar(20), isnull(t.JournalNo, 0)) AS Jr,
    CASE WHEN t.Value < 0 THEN convert(nvarchar(30), convert(decimal(19,2), abs(t.Value))) ELSE '' END AS Debit,
    CASE WHEN t.Value > 0 THEN convert(nvarchar(30), convert(decimal(19,2), abs(t.Value))) ELSE '' END AS Credit,
    convert(nvarchar(50), '') AS Balance, t.Balance AS BalanceValue, t.Remaining, abs(t.Value) AS OriginalAmount, datediff(day, t.DateRaised, getdate()) AS [Days]
  FROM dbo.sl_trn t LEFT JOIN dbo.gl_trn_types ty ON t.TrnTypeID = ty.CodeID
  WHERE t.AccountID = @AccountID AND t.DateRaised BETWEEN @fromDate AND @tillDate
  ORDER BY t.DateRaised, t.TransactionID
  SELECT a.AccountID AS AccountNo, a.AccountName AS [Name], adr.Contact, adr.eMail, adr.TelNo, a.Balance AS BalanceValue
  FROM dbo.sl_acc a LEFT JOIN dbo.add_adr adr ON adr.AccountID = a.AccountID AND adr.SourceID = 3 AND adr.TypeID = 1
  WHERE a.AccountID = @AccountID
END
GO

CREATE PROCEDURE dbo.sl_ledgerPost
  @DateRaised datetime2(2),
  @AccountID int,
  @Reference nvarchar(255),
  @Amount decimal(19,5),
  @AmountB decimal(19,5),
  @DebitCredit varchar(255),
  @JournalNo int,
  @TrnTypeID int,
  @rValue decimal(19,5),
  @ConversionRate decimal(19,6)
AS
BEGIN
  SET NOCOUNT ON
  -- A debit raises what the customer owes; debits are stored negative, credits positive. Amount is in the account's currency, AmountB in the base
  -- currency; rValue is the part of a credit not yet applied (0 for invoices) and is kept as Remaining.
  DECLARE @sign int = CASE WHEN @DebitCredit = 'Debit' THEN -1 ELSE 1 END
  UPDATE dbo.sl_acc SET Balance = isnull(Balance, 0) + @sign * @Amount, BBalance = isnull(BBalance, 0) + @sign * @AmountB, LastUpdated = getdate()
  WHERE AccountID = @AccountID
  -- Balance is the running balance in the account's currency in date order (DateRaised, then TransactionID), as the statement and its
  -- brought-forward figure read it; a line dated before lines already held moves their Balance by its Value.
  DECLARE @Value decimal(19,5) = @sign * @Amount
  DECLARE @Balance decimal(19,5) = @Value + isnull((SELECT TOP 1 Balance FROM dbo.sl_trn WHERE AccountID = @AccountID AND DateRaised <= @DateRaised
    ORDER BY DateRaised DESC, TransactionID DESC), 0)
  UPDATE dbo.sl_trn SET Balance = Balance + @Value WHERE AccountID = @AccountID AND DateRaised > @DateRaised
  INSERT dbo.sl_trn (AccountID, DateRaised, Reference, Value, BValue, BBalance, JournalNo, TrnTypeID, Remaining, ConversionRate, Balance)
  SELECT @AccountID, @DateRaised, @Reference, @Value, @sign * @AmountB, Balance, @JournalNo, @TrnTypeID, @rValue, @ConversionRate, @Balance
  FROM dbo.sl_acc WHERE AccountID = @AccountID
  DECLARE @TransactionID int = SCOPE_IDENTITY()
  -- A Credit with an unapplied part (a payment on account, the rest of a return note) is held in sl_trn_rtn, in the account's
  -- currency, until it is set against invoices or refunded; rBalance is what the account holds there.
  IF @DebitCredit = 'Credit' AND @rValue > 0
    INSERT dbo.sl_trn_rtn (AccountID, Value, DateRaised, JrNo, ConversionRate, Reference, TrnTypeID)
    VALUES (@AccountID, @rValue, @DateRaised, @JournalNo, @ConversionRate, @Reference, @TrnTypeID)
  UPDATE dbo.sl_acc SET rBalance = isnull((SELECT sum(Value) FROM dbo.sl_trn_rtn WHERE AccountID = @AccountID), 0) WHERE AccountID = @AccountID
  SELECT @TransactionID
END
GO

CREATE PROCEDURE dbo.sl_pl_contr_insert
  @AccountID int,
  @ContractNo nvarchar(255),
  @ItemNumber varchar(50),
  @MinQty int,
  @UnitPrice decimal(19,5),
  @LeadTime int,
  @DefaultContract int,
  @Ledger varchar(255),
  @uomID int
AS
BEGIN
  SET NOCOUNT ON
  -- @Ledger 'SL' writes a customer contract, anything else a supplier one; a default contract
  -- replaces the account's previous default for the item.
  IF @Ledger = 'SL' BEGIN
    IF @DefaultContract = 1 UPDATE dbo.cu_con SET DefaultContract = 0 WHERE AccountID = @AccountID AND ItemNumber = @ItemNumber
    INSERT dbo.cu_con (AccountID, ContractNo, ItemNumber, MinQty, UnitPrice, LeadTime, DefaultContract, uomID, DateRaised, LastUpdated)
    VALUES (@AccountID, @ContractNo, @ItemNumber, @MinQty, @UnitPrice, @LeadTime, @DefaultContract, @uomID, getdate(), getdate())
  END ELSE BEGIN
    IF @DefaultContract = 1 UPDATE dbo.su_con SET DefaultContract = 0 WHERE AccountID = @AccountID AND ItemNumber = @ItemNumber
    INSERT dbo.su_con (AccountID, ContractNo, ItemNumber, MinQty, UnitPrice, LeadTime, DefaultContract, uomID, DateRaised, LastUpdated)
    VALUES (@AccountID, @ContractNo, @ItemNumber, @MinQty, @UnitPrice, @LeadTime, @DefaultContract, @uomID, getdate(), getdate())
  END
  SELECT SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE dbo.sl_pl_contr_update
  @TransactionID int,
  @ContractNo nvarchar(255),
  @MinQty int,
  @UnitPrice decimal(19,5),
  @LeadTime int,
  @DefaultContract bit,
  @Ledger varchar(255),
  @uomID int
AS
BEGIN
  SET NOCOUNT ON
  IF @Ledger = 'SL' BEGIN
    IF @DefaultContract = 1
      UPDATE c SET DefaultContract = 0 FROM dbo.cu_con c JOIN dbo.cu_con t ON c.AccountID = t.AccountID AND c.ItemNumber = t.ItemNumber WHERE t.TransactionID = @TransactionID
    UPDATE dbo.cu_con SET ContractNo = @ContractNo, MinQty = @MinQty, UnitPrice = @UnitPrice, LeadTime = @LeadTime,
      DefaultContract = @DefaultContract, uomID = @uomID, LastUpdated = getdate() WHERE TransactionID = @TransactionID
  END ELSE BEGIN
    IF @DefaultContract = 1
      UPDATE c SET DefaultContract = 0 FROM dbo.su_con c JOIN dbo.su_con t ON c.AccountID = t.AccountID AND c.ItemNumber = t.ItemNumber WHERE t.TransactionID = @TransactionID
    UPDATE dbo.su_con SET ContractNo = @ContractNo, MinQty = @MinQty, UnitPrice = @UnitPrice, LeadTime = @LeadTime,
      DefaultContract = @DefaultContract, uomID = @uomID, LastUpdated = getdate() WHERE TransactionID = @TransactionID
  END
END
GO

CREATE PROCEDURE dbo.sl_rpt_cc
  @days int
AS
BEGIN
  SET NOCOUNT ON
  -- Credit control: customers whose oldest unpaid invoice is older than @days, then their invoices.
  -- The balance is in the customer's currency, beside its symbol: each invoice's base Remaining times its rate.
  SELECT t.AccountID AS AccountNo, cu.AccountName AS [Name], sum(t.Remaining * isnull(nullif(t.ConversionRate, 0), 1)) AS BalanceValue, min(t.DateRaised) AS Oldest,
    cu.CreditLimit, cur.CurrencySymbol
  FROM dbo.sj_jr_trn t JOIN dbo.sl_acc cu ON t.AccountID = cu.AccountID LEFT JOIN dbo.cmp_cur cur ON cu.CurrencyID = cur.CurrencyID
  WHERE t.Remaining <> 0 AND t.DateRaised < dateadd(day, -@days, getdate())
  GROUP BY t.AccountID, cu.AccountName, cu.CreditLimit, cur.CurrencySymbol ORDER BY t.AccountID
  SELECT t.AccountID AS AccountNo, t.InvoiceNo, t.DateRaised AS [Date], datediff(day, t.DateRaised, getdate()) AS [Days],
    t.Net + t.Tax + t.Shipping AS InvoiceValue, t.Remaining AS BalanceValue, t.TransactionID AS InvoiceID
  FROM dbo.sj_jr_trn t
  WHERE t.Remaining <> 0 AND t.DateRaised < dateadd(day, -@days, getdate())
  ORDER BY t.AccountID, t.DateRaised
END
GO

CREATE PROCEDURE dbo.su_act_receiving
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Deliveries received per supplier in the period.
  SELECT l.SupplierID AS AccountNo, isnull(a.AccountName, '') AS [Name], count(*) AS Deliveries, sum(l.Rec) AS Quantity,
    sum(l.Rec * l.UnitPrice) AS Net
  FROM dbo.ar_lns l LEFT JOIN dbo.pl_acc a ON l.SupplierID = a.AccountID
  WHERE l.BuildBuy = 1 AND l.DateCompleted BETWEEN @fromDate AND @tillDate
  GROUP BY l.SupplierID, a.AccountName ORDER BY l.SupplierID
END
GO

CREATE PROCEDURE dbo.su_act_sum
  @WeekStart datetime2(2) = NULL,
  @MonthStart datetime2(2) = NULL,
  @YearStart datetime2(2) = NULL,
  @YearEnd datetime2(2) = NULL,
  @fromDate datetime2(2) = NULL,
  @tillDate datetime2(2) = NULL
AS
BEGIN
  SET NOCOUNT ON
  -- Purchasing dashboard. Called with the week/month/year bounds, or with one period.
  IF @WeekStart IS NOT NULL
    SELECT
      (SELECT count(*) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @WeekStart AND @YearEnd) AS DeliveriesWeek,
      (SELECT count(*) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @MonthStart AND @YearEnd) AS DeliveriesMonth,
      (SELECT count(*) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @YearStart AND @YearEnd) AS DeliveriesYear,
      isnull((SELECT sum(Net) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @YearStart AND @YearEnd), 0) AS InvoicedYear,
      (SELECT count(*) FROM dbo.pl_acc WHERE DateRaised BETWEEN @YearStart AND @YearEnd) AS NewSuppliers
  ELSE
    SELECT
      (SELECT count(*) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @fromDate AND @tillDate) AS Deliveries,
      isnull((SELECT sum(Rec * UnitPrice) FROM dbo.ar_lns WHERE BuildBuy = 1 AND DateCompleted BETWEEN @fromDate AND @tillDate), 0) AS Net,
      (SELECT count(*) FROM dbo.pj_jr_trn WHERE DateRaised BETWEEN @fromDate AND @tillDate) AS Invoices,
      (SELECT count(*) FROM dbo.pro_cur WHERE BuildBuy = 1 AND DateRaised BETWEEN @fromDate AND @tillDate) AS Orders
END
GO

CREATE PROCEDURE dbo.su_act_sum2
  @WeekStart datetime2(2) = NULL,
  @MonthStart datetime2(2) = NULL,
  @YearStart datetime2(2) = NULL,
  @YearEnd datetime2(2) = NULL,
  @fromDate datetime2(2) = NULL,
  @tillDate datetime2(2) = NULL
AS
BEGIN
  SET NOCOUNT ON
  -- Top suppliers by value received, for the same two calling forms as su_act_sum. Then the open
  -- value of the orders not printed and of those printed (the totals of the purchase order index
  -- pages, po_ordersvalue_index).
  DECLARE @f datetime2(2) = isnull(@fromDate, @YearStart), @t datetime2(2) = isnull(@tillDate, @YearEnd)
  SELECT TOP 10 l.SupplierID AS AccountNo, isnull(a.AccountName, '') AS [Name], count(*) AS Deliveries, sum(l.Rec * l.UnitPrice) AS Net
  FROM dbo.ar_lns l LEFT JOIN dbo.pl_acc a ON l.SupplierID = a.AccountID
  WHERE l.BuildBuy = 1 AND l.DateCompleted BETWEEN @f AND @t
  GROUP BY l.SupplierID, a.AccountName ORDER BY Net DESC
  SELECT isnull(sum(CASE WHEN isnull(OrderLoaded, 0) = 0 THEN (OrQty - isnull(RInvQty, 0)) * UnitPrice END), 0) AS OpenValue,
    isnull(sum(CASE WHEN OrderLoaded = 1 THEN (OrQty - isnull(RInvQty, 0)) * UnitPrice END), 0) AS Committed
  FROM dbo.pro_cur WHERE BuildBuy = 1 AND isnull(StockOrderX, 0) = 0 AND OrQty - isnull(RInvQty, 0) > 0
END
GO

CREATE PROCEDURE dbo.user_insert
  @UserID int,
  @UserName nvarchar(255),
  @UserPassword nvarchar(255),
  @FirstName nvarchar(255),
  @LastName nvarchar(255),
  @RoleID int,
  @DateStarted datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- Returns the new user's ID, or 0 when the name is taken.
  IF EXISTS (SELECT 1 FROM dbo.us_users WHERE UserName = @UserName) BEGIN SELECT 0 RETURN END
  DECLARE @NewID int = isnull((SELECT max(UserID) FROM dbo.us_users), 0) + 1
  INSERT dbo.us_users (UserID, UserName, UserPassword, FirstName, LastName, RoleID, DateCreated, LastUpdated, TypeID)
  VALUES (@NewID, @UserName, @UserPassword, @FirstName, @LastName, @RoleID, @DateStarted, getdate(), 0)
  SELECT @NewID
END
GO

CREATE PROCEDURE dbo.user_update
  @UserID int,
  @UserName nvarchar(255),
  @UserPassword nvarchar(255),
  @FirstName nvarchar(255),
  @LastName nvarchar(255),
  @RoleID int,
  @DateStarted datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  -- An empty password keeps the current one.
  UPDATE dbo.us_users SET UserName = @UserName, UserPassword = CASE WHEN isnull(@UserPassword, '') = '' THEN UserPassword ELSE @UserPassword END,
    FirstName = @FirstName, LastName = @LastName, RoleID = @RoleID, DateCreated = @DateStarted, LastUpdated = getdate()
  WHERE UserID = @UserID
END
GO

CREATE PROCEDURE dbo.user_verify
  @UserName nvarchar(255),
  @updateLogin bit
AS
BEGIN
  SET NOCOUNT ON
  -- The user of that name, with the password hash the client's sign-in checks; @updateLogin
  -- stamps the login time.
  IF @updateLogin = 1 UPDATE dbo.us_users SET LastLogin = getdate() WHERE UserName = @UserName
  SELECT u.UserID, u.UserName, u.UserPassword, u.FirstName, u.LastName, u.RoleID, isnull(r.RoleName, '') AS RoleName, u.TypeID, u.LastLogin,
    u.LastUpdated, u.ImageID, u.UserImage
  FROM dbo.us_users u LEFT JOIN dbo.us_roles r ON u.RoleID = r.RoleID WHERE u.UserName = @UserName
END
GO

CREATE PROCEDURE dbo.users_load
AS
BEGIN
  SET NOCOUNT ON
  SELECT u.UserID, u.UserName, u.FirstName, u.LastName, u.RoleID, isnull(r.RoleName, '') AS RoleName, u.DateCreated AS DateStarted,
    u.LastLogin, u.LastUpdated, u.TypeID
  FROM dbo.us_users u LEFT JOIN dbo.us_roles r ON u.RoleID = r.RoleID ORDER BY u.UserName
END
GO
