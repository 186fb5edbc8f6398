CREATE TABLE dbo.add_adr (
  AddressID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  AddLine1 nvarchar(100) NULL,
  AddLine2 nvarchar(100) NULL,
  AddLine3 nvarchar(100) NULL,
  AddLine4 nvarchar(100) NULL,
  AddPostCode nvarchar(100) NULL,
  Contact nvarchar(100) NULL,
  eMail nvarchar(100) NULL,
  IsDefault bit NULL,
  SourceID int NULL,
  TelNo nvarchar(100) NULL,
  TypeID int NULL,
  FaxNo nvarchar(100) NULL,
  TypeName nvarchar(100) NULL,
  UseName bit NULL,
  LastUpdated datetime2(2) NULL
)
GO

CREATE TABLE dbo.app_info (
  Property nvarchar(100) NULL,
  Value sql_variant NULL,
  Value2 sql_variant NULL,
  Value3 sql_variant NULL
)
GO

CREATE TABLE dbo.app_lbl_str3 (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  CodeID int NULL,
  TypeID int NULL,
  Label nvarchar(100) NULL
)
GO

CREATE TABLE dbo.app_lbl_views (
  CodeID int NOT NULL PRIMARY KEY,
  Label nvarchar(100) NULL
)
GO

CREATE TABLE dbo.ar_bm_rev (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  DateRaised datetime2(2) NULL,
  Depth int NULL,
  ItemNumber varchar(50) NULL,
  ItemNumber2 varchar(50) NULL,
  Revision nvarchar(100) NULL,
  RevNote nvarchar(max) NULL,
  TypeID int NULL
)
GO

CREATE TABLE dbo.ar_dc_jr (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  CodeID int NULL,
  DateRaised datetime2(2) NULL,
  ItemNumber varchar(50) NULL,
  JobNo nvarchar(100) NULL,
  JobNoID int NULL,
  Qty int NULL,
  Unit int NULL,
  UnitCost decimal(19,5) NULL
)
GO

CREATE TABLE dbo.ar_discsp_jr (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  CodeID int NULL,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  DateRaised datetime2(2) NULL,
  JrNo int NULL,
  Posted bit NOT NULL DEFAULT 0,
  Reference nvarchar(100) NULL,
  Value decimal(19,5) NULL
)
GO

CREATE TABLE dbo.ar_inv_avg (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AvgVal decimal(19,5) NULL,
  DateRaised datetime2(2) NULL,
  ItemNumber varchar(50) NULL,
  Stock int NULL
)
GO

CREATE TABLE dbo.ar_inv_mov (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  DateLogged datetime2(2) NULL,
  ItemNumber varchar(50) NULL,
  KeyID int NULL,
  LocationID int NULL,
  LotID int NULL,
  Qty int NULL,
  Reference nvarchar(100) NULL,
  TypeID int NULL
)
GO

CREATE TABLE dbo.ar_inv_var (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  DateRaised datetime2(2) NULL,
  ItemNumber varchar(50) NULL,
  ItemsCount int NULL,
  LocationID int NULL,
  Qty int NULL,
  RecordID int NULL,
  RecordName nvarchar(100) NULL,
  StatusID int NULL,
  Stock int NULL,
  UnitValue decimal(19,5) NULL
)
GO

CREATE TABLE dbo.ar_lns (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AckDate nvarchar(max) NULL,
  AddressID int NULL,
  AssyQty int NULL,
  Batch bit NULL,
  BatchID int NULL,
  bomDepth int NULL,
  bomKey int NULL,
  BuildBuy int NULL,
  ConversionRate decimal(19,6) NULL,
  CustomerID int NULL,
  DateCompleted datetime2(2) NULL,
  DateRaised datetime2(2) NULL,
  DateReq datetime2(2) NULL,
  DelNoteNo nvarchar(100) NULL,
  dsLine tinyint NULL,
  ItemNumber varchar(50) NULL,
  JobNo nvarchar(100) NULL,
  JobNoID int NULL,
  LocationID int NULL,
  LotID int NULL,
  OrderQty int NULL,
  OrderSourceID int NULL,
  OrQty int NULL,
  ParentItem varchar(50) NULL,
  ParentJobNoID int NULL,
  PContractNo nvarchar(100) NULL,
  ProcessID int NULL,
  Rec int NULL,
  RInvQty int NULL,
  SerialID int NULL,
  ShipMethodID int NULL,
  StatusID int NULL,
  StockOrderX int NULL,
  SupplierID int NULL,
  UnitPrice decimal(19,5) NULL,
  uomID int NULL,
  uomIDSKU int NULL,
  uomMultiple decimal(19,5) NULL,
  WorkOrderID int NULL,
  InvoiceID int NULL,
  reservLine bit NULL,
  CompletedQty int NULL
)
GO

CREATE TABLE dbo.ar_lns_chgs (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  JobNoID int NULL,
  LastUpdated datetime2(2) NULL,
  Remarks nvarchar(max) NULL
)
GO

CREATE TABLE dbo.ar_lns_del (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  BuildBuy int NULL,
  DateRaised datetime2(2) NULL,
  DateReq datetime2(2) NULL,
  DelDate datetime2(2) NULL,
  ItemNumber varchar(50) NULL,
  JobNo nvarchar(100) NULL,
  OrderQty int NULL,
  AccountID int NULL
)
GO

CREATE TABLE dbo.ar_oe_lns (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  AckDate nvarchar(max) NULL,
  AddressID int NULL,
  ArQty int NULL,
  ContractNo nvarchar(100) NULL,
  ConversionRate decimal(19,6) NULL,
  DateCompleted datetime2(2) NULL,
  DateRaised datetime2(2) NULL,
  DateReq datetime2(2) NULL,
  DateShipped datetime2(2) NULL,
  DelNoteNo nvarchar(100) NULL,
  Disp int NULL,
  DispDate datetime2(2) NULL,
  DispMethodID int NULL,
  dsAddress bit NULL,
  InvoiceID int NULL,
  IssueID int NULL,
  ItemDiscount decimal(19,5) NULL,
  ItemNumber varchar(50) NULL,
  JobNo nvarchar(100) NULL,
  JobNoID int NULL,
  LineDiscount decimal(19,5) NULL,
  LineTypeID int NULL,
  LocationID int NULL,
  LotID int NULL,
  OrderPO nvarchar(100) NULL,
  OrderQty int NULL,
  OrderTypeID int NULL,
  Rec int NULL,
  SalesOrder nvarchar(100) NULL,
  SerialID int NULL,
  ShipMethodID int NULL,
  SourceID int NULL,
  StatusID int NULL,
  SupplierID int NULL,
  UnitPrice decimal(19,5) NULL,
  uomID int NULL,
  uomIDSKU int NULL,
  uomMultiple decimal(19,5) NULL,
  UserID int NULL,
  WorkOrder nvarchar(100) NULL,
  WorkOrderID int NULL,
  CustOrderRef nvarchar(100) NULL
)
GO

CREATE TABLE dbo.ar_oe_sh (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  AddressID int NULL,
  CarrierID int NULL,
  CarrierRef nvarchar(100) NULL,
  Charges decimal(19,5) NULL,
  ConversionRate decimal(19,6) NULL,
  DateRaised datetime2(2) NULL,
  dsAddress bit NULL,
  GrossWeight decimal(19,5) NULL,
  InvoiceID int NULL,
  Lines int NULL,
  MethodID int NULL,
  NetWeight decimal(19,5) NULL,
  Packs int NULL,
  Pallets decimal(19,5) NULL,
  RefNo nvarchar(100) NULL,
  StatusID int NULL,
  TotalVolume decimal(19,5) NULL,
  TrackNo nvarchar(100) NULL,
  TypeGoods nvarchar(100) NULL,
  NetVolume decimal(19,5) NULL,
  UserID int NULL
)
GO

CREATE TABLE dbo.ar_rj (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  CodeID int NULL,
  CompletedQty int NULL,
  DateRaised datetime2(2) NULL,
  ItemNumber varchar(50) NULL,
  JobNo nvarchar(100) NULL,
  JobNoID int NULL,
  Qty int NULL,
  WorkOrderID int NULL,
  TypeID int NULL,
  AccountID int NULL
)
GO

CREATE TABLE dbo.ar_vcr_jr (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  Code nvarchar(100) NULL,
  CodeID int NULL,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  IssueID int NULL,
  JrNo int NULL,
  Posted bit NOT NULL DEFAULT 0,
  Reference nvarchar(100) NULL,
  UsageDate datetime2(2) NULL,
  Used decimal(19,5) NULL,
  Value decimal(19,5) NULL
)
GO

CREATE TABLE dbo.bm_prs (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  ChildItem varchar(50) NULL,
  ItemNumber varchar(50) NULL,
  LastUpdated datetime2(2) NULL,
  Qty int NULL
)
GO

CREATE TABLE dbo.br_dt (
  AccountID int IDENTITY(1,1) PRIMARY KEY,
  AccountName nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL
)
GO

CREATE TABLE dbo.cmp_clabels (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  Code nvarchar(100) NULL,
  LabelD nvarchar(100) NULL,
  LabelUD nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL,
  TypeID int NULL
)
GO

CREATE TABLE dbo.cmp_code (
  CodeID int IDENTITY(1,1) PRIMARY KEY,
  Accum bit NULL,
  Code nvarchar(100) NULL,
  CodeName nvarchar(100) NULL,
  DateRaised datetime2(2) NULL,
  LastUpdated datetime2(2) NULL,
  Rate decimal(19,5) NULL,
  Shipping decimal(19,5) NULL
)
GO

CREATE TABLE dbo.cmp_cur (
  CurrencyID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  BaseCurrency bit NULL,
  ConversionRate decimal(19,6) NULL,
  Currency nvarchar(100) NULL,
  CurrencySymbol nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL,
  RegionName nvarchar(100) NULL,
  Remaining decimal(19,5) NULL
)
GO

CREATE TABLE dbo.cmp_cur_lg (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  DateRaised datetime2(2) NULL
)
GO

CREATE TABLE dbo.cmp_dt (
  AccountID int IDENTITY(1,1) PRIMARY KEY,
  crCount int NULL,
  crPrefix nvarchar(100) NULL,
  crSize int NULL,
  crSuffix nvarchar(100) NULL,
  defBarcode nvarchar(100) NULL,
  defBarWidth decimal(19,5) NULL,
  drCount int NULL,
  drPrefix nvarchar(100) NULL,
  drSize int NULL,
  drSuffix nvarchar(100) NULL,
  ID int NULL,
  ImagePath nvarchar(max) NULL,
  invCount int NULL,
  invPrefix nvarchar(100) NULL,
  invSize int NULL,
  invSuffix nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL,
  Logo varbinary(max) NULL,
  ltCount int NULL,
  ltPrefix nvarchar(100) NULL,
  ltSize int NULL,
  ltSuffix nvarchar(100) NULL,
  mailHTML bit NULL,
  mailPassword nvarchar(100) NULL,
  mailPortNo int NULL,
  mailServer nvarchar(100) NULL,
  mailSMTPAlways bit NULL,
  mailSSL bit NULL,
  mailUserName nvarchar(100) NULL,
  oeCount int NULL,
  oePrefix nvarchar(100) NULL,
  oeSize int NULL,
  oeSuffix nvarchar(100) NULL,
  qCount int NULL,
  qCountP int NULL,
  qPrefix nvarchar(100) NULL,
  qPrefixP nvarchar(100) NULL,
  qSize int NULL,
  qSizeP int NULL,
  qSuffix nvarchar(100) NULL,
  qSuffixP nvarchar(100) NULL,
  serCount int NULL,
  serPrefix nvarchar(100) NULL,
  serSize int NULL,
  serSuffix nvarchar(100) NULL,
  shCount int NULL,
  shPrefix nvarchar(100) NULL,
  shSize int NULL,
  shSuffix nvarchar(100) NULL,
  soCount int NULL,
  soPrefix nvarchar(100) NULL,
  soSize int NULL,
  soSuffix nvarchar(100) NULL,
  AccountName nvarchar(100) NULL,
  RegistrationNo nvarchar(50) NULL,
  VatNo nvarchar(50) NULL,
  FiscalYear datetime2(2) NULL,
  ValMethodID int NULL,
  Website nvarchar(255) NULL,
  MassUnit nvarchar(20) NULL,
  DimUnit nvarchar(20) NULL,
  InvoiceShip bit NULL,
  InvoiceRec bit NULL,
  BalBrackets int NULL,
  OrderPolicy int NULL,
  RecordZeroTax bit NULL,
  ImageDatabase bit NULL,
  CurrencyID int NULL,
  QuoText1 nvarchar(750) NULL,
  InvText nvarchar(250) NULL,
  InvText2 nvarchar(250) NULL,
  POText nvarchar(250) NULL,
  POText2 nvarchar(250) NULL,
  CatalogText nvarchar(250) NULL,
  DateRaised datetime2(2) NULL
)
GO

CREATE TABLE dbo.cmp_locs (
  CodeID int IDENTITY(1,1) PRIMARY KEY,
  Code nvarchar(100) NULL,
  CodeName nvarchar(100) NULL,
  DateRaised datetime2(2) NULL,
  LastUpdated datetime2(2) NULL,
  LCodeID int NULL
)
GO

CREATE TABLE dbo.cmp_ltcode (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  Code nvarchar(100) NULL,
  CodeID int NULL,
  CodeName nvarchar(100) NULL,
  LCodeID int NULL
)
GO

CREATE TABLE dbo.cmp_template (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  DateRaised datetime2(2) NULL,
  TemplateName nvarchar(100) NULL,
  TypeID int NULL
)
GO

CREATE TABLE dbo.cu_con (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  ItemNumber varchar(50) NULL,
  uomID int NULL,
  AccountID int NULL,
  ContractNo nvarchar(100) NULL,
  MinQty int NULL,
  UnitPrice decimal(19,5) NULL,
  LeadTime int NULL,
  DefaultContract bit NULL,
  DateRaised datetime2(2) NULL,
  LastUpdated datetime2(2) NULL
)
GO

CREATE TABLE dbo.cu_crm (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  Contact nvarchar(100) NULL,
  DateRaised datetime2(2) NULL,
  Description nvarchar(max) NULL
)
GO

CREATE TABLE dbo.cu_rg (
  RegionID int IDENTITY(1,1) PRIMARY KEY,
  Region nvarchar(100) NULL,
  Code nvarchar(50) NULL
)
GO

CREATE TABLE dbo.disp_methods (
  CodeID int IDENTITY(1,1) PRIMARY KEY,
  CodeDescription nvarchar(100) NULL,
  LineID int NULL,
  PQty int NULL,
  StatusID int NULL,
  Code nvarchar(50) NULL,
  Value decimal(19,5) NULL,
  LeadTime int NULL
)
GO

CREATE TABLE dbo.doc_log (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  DateRaised datetime2(2) NULL,
  DocumentName nvarchar(100) NULL,
  FilePath nvarchar(max) NULL,
  Ledger int NULL,
  MachineName nvarchar(100) NULL,
  SourceID int NULL,
  UserID int NULL
)
GO

CREATE TABLE dbo.eq_ref (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AddDetails nvarchar(max) NULL,
  CategoryID int NULL,
  DateInstalled datetime2(2) NULL,
  DateRaised datetime2(2) NULL,
  ElapsedHrs decimal(19,5) NULL,
  ImageData varbinary(max) NULL,
  ImageID nvarchar(255) NULL,
  InputRange nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL,
  Location nvarchar(100) NULL,
  Manufacturer nvarchar(100) NULL,
  NetCost decimal(19,5) NULL,
  OutputRange nvarchar(100) NULL,
  ParentCategoryID int NULL,
  Supplier nvarchar(100) NULL,
  TagName nvarchar(100) NULL,
  TagNo nvarchar(100) NULL,
  TypeID int NULL
)
GO

CREATE TABLE dbo.eq_ty (
  CategoryID int IDENTITY(1,1) PRIMARY KEY,
  Category nvarchar(100) NULL,
  ParentCategoryID int NULL,
  Code nvarchar(50) NULL
)
GO

CREATE TABLE dbo.ext_inv_mov (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  BranchID int NULL,
  DateLogged datetime2(2) NULL,
  ItemNumber varchar(50) NULL,
  LocationID int NULL,
  Qty int NULL,
  Reference nvarchar(100) NULL,
  UnitValue decimal(19,5) NULL
)
GO

CREATE TABLE dbo.gl_acc (
  AccountID int NOT NULL PRIMARY KEY,
  AccountName nvarchar(100) NULL,
  AccountTypeID int NULL,
  AddDescription nvarchar(max) NULL,
  Balance decimal(19,5) NULL DEFAULT 0,
  DateCreated datetime2(2) NULL,
  IsActive bit NULL,
  LastUpdated datetime2(2) NULL
)
GO

CREATE TABLE dbo.gl_acc_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  DateRaised datetime2(2) NULL,
  JournalNo int NULL,
  Ledger int NULL,
  LedgerAccID int NULL,
  Rec int NULL,
  Reference nvarchar(100) NULL,
  TrnTypeID int NULL,
  Value decimal(19,5) NULL,
  Posted bit NULL,
  Balance decimal(19,5) NULL
)
GO

CREATE TABLE dbo.gl_bd_lg (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  ClosedValue decimal(19,5) NULL,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  DateRaised datetime2(2) NULL,
  InvoiceID int NULL,
  JournalNo int NULL,
  Ledger int NULL,
  ODays int NULL
)
GO

CREATE TABLE dbo.gl_bl_template (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  Amount decimal(19,5) NULL,
  Ledger varchar(50) NULL,
  Reference nvarchar(100) NULL,
  TemplateID int NULL
)
GO

CREATE TABLE dbo.gl_defaults (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  CLabel nvarchar(100) NULL,
  DateRaised datetime2(2) NULL,
  Description nvarchar(max) NULL,
  LastUpdated datetime2(2) NULL,
  TaskName nvarchar(100) NULL
)
GO

CREATE TABLE dbo.gl_jr (
  TransactionNo int IDENTITY(1,1) PRIMARY KEY,
  CategoryID int NULL,
  DateRaised datetime2(2) NULL,
  GLAccountID int NULL,
  GLTypeID int NULL,
  TransactionName nvarchar(100) NULL
)
GO

CREATE TABLE dbo.gl_trn_types (
  CodeID int NOT NULL PRIMARY KEY,
  AccountID int NULL,
  Code nvarchar(100) NULL,
  CodeName nvarchar(100) NULL
)
GO

CREATE TABLE dbo.gl_types (
  TypeID int NOT NULL PRIMARY KEY,
  LowerLimit int NULL,
  TypeDesc nvarchar(100) NULL,
  UpperLimit int NULL
)
GO

CREATE TABLE dbo.inv_bb (
  BuildBuyID int NOT NULL PRIMARY KEY,
  BuildBuy nvarchar(100) NULL
)
GO

CREATE TABLE dbo.inv_bc (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  CodeID int NULL,
  ItemNumber varchar(50) NULL,
  LastUpdated datetime2(2) NULL,
  Units decimal(19,5) NULL,
  UnitValue decimal(19,5) NULL
)
GO

CREATE TABLE dbo.inv_brd (
  CodeID int IDENTITY(1,1) PRIMARY KEY,
  CodeName nvarchar(100) NULL,
  Code nvarchar(50) NULL
)
GO

CREATE TABLE dbo.inv_cat (
  ItemNumber varchar(50) NOT NULL PRIMARY KEY,
  BodyText nvarchar(max) NULL,
  DateRaised datetime2(2) NULL,
  DisplayDescription nvarchar(max) NULL,
  DisplayTitle nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL
)
GO

CREATE TABLE dbo.inv_clr (
  CodeID int IDENTITY(1,1) PRIMARY KEY,
  Code nvarchar(100) NULL,
  CodeName nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL
)
GO

CREATE TABLE dbo.inv_dc_ty (
  CodeID int IDENTITY(1,1) PRIMARY KEY,
  Code nvarchar(100) NULL,
  CodeDescription nvarchar(100) NULL,
  Value decimal(19,5) NULL
)
GO

CREATE TABLE dbo.inv_image (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  CaptionText nvarchar(100) NULL,
  FilePath nvarchar(max) NULL,
  ImageData varbinary(max) NULL,
  ImageID nvarchar(255) NULL,
  ItemNumber varchar(50) NULL,
  LastUpdated datetime2(2) NULL,
  ViewID int NULL
)
GO

CREATE TABLE dbo.inv_in (
  ItemNumber varchar(50) NOT NULL PRIMARY KEY,
  AvgVal decimal(19,5) NOT NULL DEFAULT 0,
  BrdID int NULL,
  BuildBuy int NULL,
  CategoryID int NULL,
  ChildItem varchar(50) NULL,
  clrID int NULL,
  DateRaised datetime2(2) NULL,
  DefaultImageID int NULL,
  DefaultLeadTime int NOT NULL DEFAULT 0,
  DimensionH decimal(19,5) NULL,
  DimensionL decimal(19,5) NULL,
  DimensionW decimal(19,5) NULL,
  Discontinued bit NOT NULL DEFAULT 0,
  EAN bigint NULL,
  gWeight decimal(19,5) NULL,
  ItemDesc nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL,
  LevelsID int NULL,
  LotReq bit NULL,
  Manufacturer nvarchar(100) NULL,
  MaterialID int NULL,
  NonStock bit NULL,
  nWeight decimal(19,5) NULL,
  RecordID int NULL,
  ReOrderLevel int NULL,
  ReOrderQty int NULL,
  ReSetCostsOnOrderComp bit NULL,
  SerReq bit NULL,
  SizeID int NULL,
  SupplierDesc nvarchar(100) NULL,
  uomID int NULL,
  ViewID int NULL
)
GO

CREATE TABLE dbo.inv_item_tx (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  CodeID int NULL,
  ItemNumber varchar(50) NULL,
  LCodeID int NULL
)
GO

CREATE TABLE dbo.inv_loc_ty (
  LocationTypeID int NOT NULL PRIMARY KEY,
  LocationCode nvarchar(100) NULL,
  LocationType nvarchar(100) NULL
)
GO

-- The bill-of-material levels an item is given (inv_in.LevelsID).
CREATE TABLE dbo.inv_lvl (
  LevelsID int NOT NULL PRIMARY KEY,
  Levels nvarchar(75) NULL
)
GO


CREATE TABLE dbo.inv_lt (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  DateRaised datetime2(2) NULL,
  ItemNumber varchar(50) NULL,
  LotNo nvarchar(100) NULL,
  RecordNo nvarchar(100) NULL,
  StatusID int NULL
)
GO

CREATE TABLE dbo.inv_mat (
  MaterialID int IDENTITY(1,1) PRIMARY KEY,
  Material nvarchar(100) NULL,
  Code nvarchar(50) NULL
)
GO

CREATE TABLE dbo.inv_prod (
  ItemNumber varchar(50) NOT NULL PRIMARY KEY,
  BuildInstr nvarchar(max) NULL,
  LastUpdated datetime2(2) NULL,
  ProcessID nvarchar(50) NULL,
  RevisionNo nvarchar(100) NULL
)
GO

CREATE TABLE dbo.inv_rj_ty (
  CodeID int IDENTITY(1,1) PRIMARY KEY,
  Code nvarchar(100) NULL,
  CodeDescription nvarchar(100) NULL,
  Value decimal(19,5) NULL
)
GO

CREATE TABLE dbo.inv_ser (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  DateRaised datetime2(2) NULL,
  ItemNumber varchar(50) NULL,
  LocationID int NULL,
  OnPick bit NULL,
  RecordNo nvarchar(100) NULL,
  StatusID int NULL
)
GO

CREATE TABLE dbo.inv_sf (
  LocationID int IDENTITY(1,1) PRIMARY KEY,
  DefaultLoc bit NOT NULL DEFAULT 0,
  ItemNumber varchar(50) NULL,
  LastUpdated datetime2(2) NULL,
  Location nvarchar(100) NULL,
  LocationTypeID int NULL,
  LocStock int NULL,
  LotExists bit NULL,
  LotID int NULL,
  OrderQty int NULL,
  OrQty int NULL,
  ReOrderLevel int NULL,
  ReOrderQty int NULL,
  RStock int NULL,
  StockOrderX int NULL,
  WarehouseID int NULL,
  UnitValue decimal(19,5) NULL,
  RecordID AS LotID -- the lot the location holds, as completing a lot (LotHeaderUpdate) selects it
)
GO

CREATE TABLE dbo.inv_sim (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  ItemNumber varchar(50) NULL,
  ItemNumber2 varchar(50) NULL
)
GO

CREATE TABLE dbo.inv_sp (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  ItemNumber varchar(50) NULL,
  LastUpdated datetime2(2) NULL,
  LeadTime int NULL,
  QtyBreak int NULL,
  TypeID int NULL,
  UnitPrice decimal(19,5) NULL,
  uomID int NULL
)
GO

CREATE TABLE dbo.inv_sp_ty (
  TypeID int IDENTITY(1,1) PRIMARY KEY,
  TypeName nvarchar(100) NULL
)
GO

CREATE TABLE dbo.inv_spec (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  ItemNumber varchar(50) NULL,
  LineDescription nvarchar(max) NULL
)
GO

CREATE TABLE dbo.inv_sz (
  CodeID int IDENTITY(1,1) PRIMARY KEY,
  CodeName nvarchar(100) NULL,
  Code nvarchar(50) NULL
)
GO

CREATE TABLE dbo.inv_trn_ty (
  TransactionTypeID int NOT NULL PRIMARY KEY,
  TransactionType nvarchar(100) NULL
)
GO

CREATE TABLE dbo.inv_ty (
  CategoryID int IDENTITY(1,1) PRIMARY KEY,
  Category nvarchar(100) NULL,
  ParentCategoryID int NULL
)
GO

CREATE TABLE dbo.inv_uom (
  uomID int IDENTITY(1,1) PRIMARY KEY,
  LastUpdated datetime2(2) NULL,
  parentID int NULL,
  TypeID int NULL,
  uomDescription nvarchar(100) NULL,
  uomMultiple decimal(19,5) NULL
)
GO

CREATE TABLE dbo.inv_var (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  DateRaised datetime2(2) NULL,
  ItemsCount int NULL,
  RecordName nvarchar(100) NULL,
  StatusID int NULL,
  AdjustValue decimal(19,5) NOT NULL DEFAULT 0
)
GO

CREATE TABLE dbo.oe_disc (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  Code nvarchar(100) NULL,
  CodeDescription nvarchar(100) NULL,
  DateRaised datetime2(2) NULL,
  LastUpdated datetime2(2) NULL,
  Percentage decimal(19,5) NULL,
  StatusID int NULL,
  TotalCost decimal(19,5) NULL DEFAULT 0
)
GO

-- The special discounts themselves: activating one (StatusID 22) sets the others to 23 here.
CREATE VIEW dbo.oe_disc_jr AS
SELECT RecordID, Code, CodeDescription, DateRaised, LastUpdated, Percentage, StatusID, TotalCost
FROM dbo.oe_disc
GO

CREATE TABLE dbo.oe_lns (
  WorkOrderID int NOT NULL PRIMARY KEY,
  AccountID int NULL,
  AckDate nvarchar(max) NULL,
  AddressID int NULL,
  ContractNo nvarchar(100) NULL,
  DateRaised datetime2(2) NULL,
  DateReq datetime2(2) NULL,
  Disp int NULL,
  ItemDiscount decimal(19,5) NULL,
  ItemNumber varchar(50) NULL,
  JobNoID int NULL,
  LineDiscount decimal(19,5) NULL,
  OnPick bit NULL,
  OrderQty int NULL,
  OrderSourceID int NULL,
  OrderTypeID int NULL,
  OrQty int NULL,
  ShipMethodID int NULL,
  ShippedQty int NULL,
  StatusID int NULL,
  StockOrderX int NULL,
  UnitPrice decimal(19,5) NULL,
  uomID int NULL,
  uomMultiple decimal(19,5) NULL,
  WorkOrder nvarchar(100) NULL,
  ConversionRate decimal(19,6) NULL,
  UserID int NULL,
  CustOrderRef nvarchar(100) NULL,
  SalesOrder nvarchar(100) NULL,
  SourceID int NULL,
  OrderPO nvarchar(100) NULL,
  ArQty int NULL
)
GO

CREATE TABLE dbo.oe_pos_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  ConversionRate decimal(19,6) NULL,
  DateRaised datetime2(2) NULL,
  JournalNo int NULL,
  Paid decimal(19,5) NULL,
  Posted bit NULL,
  SalesRef nvarchar(100) NULL,
  TrnTypeID int NULL,
  UserID int NULL,
  CurrencyID int NULL
)
GO

CREATE TABLE dbo.oe_quo (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  Converted bit NULL,
  DateRaised datetime2(2) NULL,
  QName nvarchar(100) NULL,
  SourceID int NULL,
  StatusID int NULL,
  Value decimal(19,5) NULL,
  QNo nvarchar(50) NULL,
  ShipMethodID int NULL,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  LastUpdated datetime2(2) NULL
)
GO

CREATE TABLE dbo.oe_quo_ln (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  RecordID int NULL,
  ItemNumber varchar(50) NULL,
  UnitPrice decimal(19,5) NULL,
  Quantity int NULL,
  ItemDiscount decimal(19,5) NULL,
  uomID int NULL
)
GO

CREATE TABLE dbo.oe_quo_nc (
  RecordID int NOT NULL PRIMARY KEY,
  AccountName nvarchar(100) NULL,
  eMail nvarchar(100) NULL,
  TelNo nvarchar(100) NULL,
  Contact nvarchar(100) NULL,
  AddLine1 nvarchar(100) NULL,
  AddLine2 nvarchar(100) NULL,
  AddLine3 nvarchar(100) NULL,
  AddPostCode nvarchar(100) NULL,
  AddCountry nvarchar(100) NULL,
  RegionID int NULL,
  TaxLocationID int NULL,
  TypeID int NULL,
  LastContacted datetime2(2) NULL,
  DateRaised datetime2(2) NULL,
  Deleted bit NULL
)
GO

CREATE TABLE dbo.oe_ty (
  OrderTypeID int NOT NULL PRIMARY KEY,
  OrderType nvarchar(100) NULL
)
GO

CREATE TABLE dbo.oe_vcr (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  CodeID int NULL,
  DateRaised datetime2(2) NULL,
  EffectiveTill datetime2(2) NULL,
  Used decimal(19,5) NULL,
  Value decimal(19,5) NULL
)
GO

CREATE TABLE dbo.oe_vcr_ty (
  CodeID int IDENTITY(1,1) PRIMARY KEY,
  Archived bit NULL,
  Code nvarchar(100) NULL,
  CodeDescription nvarchar(100) NULL,
  DateRaised datetime2(2) NULL,
  LastUpdated datetime2(2) NULL,
  Used decimal(19,5) NULL,
  Value decimal(19,5) NULL
)
GO

-- The vouchers issued (oe_vcr) with their type, as the voucher check reads them.
CREATE VIEW dbo.oe_vcr_jr AS
SELECT v.RecordID, ty.Code, ty.CodeDescription, v.DateRaised, v.EffectiveTill, v.Used, v.Value, v.AccountID AS AccountNo
FROM dbo.oe_vcr v LEFT JOIN dbo.oe_vcr_ty ty ON v.CodeID = ty.CodeID
GO

CREATE TABLE dbo.pj_jr_py (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  InvoiceID int NULL,
  AccountID int NULL,
  Amount decimal(19,5) NULL,
  TrnTypeID int NULL,
  DateRaised datetime2(2) NULL,
  JrNo int NULL,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  Reference nvarchar(100) NULL
)
GO

CREATE TABLE dbo.pj_jr_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  DateRaised datetime2(2) NULL,
  Discount decimal(19,5) NULL,
  InvoiceNo nvarchar(100) NULL,
  JournalNo int NULL,
  LedgerRecordID int NULL,
  Net decimal(19,5) NULL,
  Posted bit NULL,
  Remaining decimal(19,5) NULL,
  Shipping decimal(19,5) NULL,
  Tax decimal(19,5) NULL,
  ShipAddressID int NULL,
  ShipMethodID int NULL,
  MultiRate tinyint NULL,
  dsAddress bit NULL
)
GO

CREATE TABLE dbo.pj_rj_inv (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  InvoiceID int NULL,
  Notes nvarchar(max) NULL,
  Qty int NULL,
  UnitPrice decimal(19,5) NULL,
  NoteID int NULL,
  ItemNumber varchar(50) NULL,
  LocationID int NULL,
  ConversionRate decimal(19,6) NULL,
  InvoiceNo nvarchar(100) NULL
)
GO

CREATE TABLE dbo.pj_rj_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  DateRaised datetime2(2) NULL,
  Net decimal(19,5) NULL,
  Shipping decimal(19,5) NULL,
  Tax decimal(19,5) NULL,
  LedgerRecordID int NULL,
  Reference nvarchar(100) NULL,
  Notes nvarchar(max) NULL,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  Posted bit NULL,
  JournalNo int NULL,
  Remaining decimal(19,5) NULL,
  InvoiceNo nvarchar(100) NULL
)
GO

CREATE TABLE dbo.pj_tx_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  CodeID int NULL,
  LCodeID int NULL,
  Tax decimal(19,5) NULL,
  Taxable decimal(19,5) NULL,
  TaxRate decimal(19,5) NULL,
  InvoiceID int NULL,
  LedgerRecordID int NULL,
  JournalNo int NULL,
  SourceID int NULL,
  CurrencyID int NULL,
  ConversionRate decimal(19,6) NULL,
  DateRaised datetime2(2) NULL,
  AccountID int NULL,
  Paid bit NOT NULL DEFAULT 0
)
GO

CREATE TABLE dbo.pl_acc (
  AccountID int IDENTITY(1,1) PRIMARY KEY,
  AccountName nvarchar(100) NULL,
  aPassWord nvarchar(100) NULL,
  Balance decimal(19,5) NULL,
  BBalance decimal(19,5) NULL,
  ConversionRate decimal(19,6) NULL,
  CreditLimit decimal(19,5) NULL,
  CurrencyID int NULL,
  DateRaised datetime2(2) NULL,
  Discount decimal(19,5) NULL,
  IsActive bit NULL,
  LastUpdated datetime2(2) NULL,
  LocCodeID int NULL,
  rBalance decimal(19,5) NULL,
  RegionID int NULL,
  ShipMethodID int NULL,
  StatusID int NULL,
  TaxNo nvarchar(100) NULL,
  TypeID int NULL,
  UserName nvarchar(100) NULL,
  Website nvarchar(100) NULL,
  LastLogin datetime2(2) NULL
)
GO

CREATE TABLE dbo.pl_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  BBalance decimal(19,5) NULL,
  BValue decimal(19,5) NULL,
  DateRaised datetime2(2) NULL,
  JournalNo int NULL,
  Reference nvarchar(100) NULL,
  TrnTypeID int NULL,
  Value decimal(19,5) NULL,
  ConversionRate decimal(19,6) NULL,
  Remaining decimal(19,5) NULL,
  Balance decimal(19,5) NULL
)
GO

CREATE TABLE dbo.pl_trn_rtn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  NoteID int NULL,
  InvoiceID int NULL,
  Value decimal(19,5) NULL,
  DateRaised datetime2(2) NULL,
  JrNo int NULL,
  ConversionRate decimal(19,6) NULL,
  Reference nvarchar(100) NULL,
  TrnTypeID int NULL
)
GO

CREATE TABLE dbo.plant_description (
  PlantID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  Area nvarchar(100) NULL,
  ExpenseRate decimal(19,5) NULL,
  LabourRate decimal(19,5) NULL,
  LastUpdated datetime2(2) NULL,
  Notes nvarchar(max) NULL,
  PlantName nvarchar(100) NULL,
  TypeID int NULL,
  DateRaised datetime2(2) NULL
)
GO

CREATE TABLE dbo.po_template (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  ItemNumber varchar(50) NULL,
  Quantity int NULL,
  TemplateID int NULL
)
GO

CREATE TABLE dbo.pro_batch (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  BatchID int NULL,
  JobNoID int NULL,
  Qty int NULL
)
GO

CREATE TABLE dbo.pro_cur (
  JobNoID int NOT NULL PRIMARY KEY,
  AccountID int NULL,
  AckDate nvarchar(max) NULL,
  AddressID int NULL,
  ArQty int NULL,
  AssyQty int NULL,
  Batch bit NULL,
  BatchID int NULL,
  BuildBuy int NULL,
  ContractNo nvarchar(100) NULL,
  ConversionRate decimal(19,6) NULL,
  CustomerID int NULL,
  DateCompleted datetime2(2) NULL,
  DateRaised datetime2(2) NULL,
  DateReq datetime2(2) NULL,
  dsLine tinyint NULL,
  IQty int NULL,
  ItemNumber varchar(50) NULL,
  JobNo nvarchar(100) NULL,
  OrderLoaded bit NULL,
  OrderQty int NULL,
  OrderSourceID int NULL,
  OrQty int NULL,
  ParentItem varchar(50) NULL,
  ParentJobNoID int NULL,
  Rec int NULL,
  RecQty int NULL,
  reservLine bit NULL,
  RInvQty int NULL,
  RQty int NULL,
  ShipMethodID int NULL,
  StatusID int NULL,
  StockOrderX int NULL,
  SupplierID int NULL,
  TransactionID int NULL,
  UnitPrice decimal(19,5) NULL,
  uomID int NULL,
  uomMultiple decimal(19,5) NULL,
  WorkOrderID int NULL,
  OrphanOrder bit NULL,
  LocationID int NULL,
  LotID int NULL,
  SerialID int NULL,
  dsAccountID int NULL,
  AckBy nvarchar(50) NULL,
  bomKey int NULL,
  bomDepth int NULL
)
GO

CREATE TABLE dbo.pro_id (
  ID int IDENTITY(1,1) PRIMARY KEY,
  DateRaised datetime2(2) NULL
)
GO

CREATE TABLE dbo.pro_st (
  StatusID int NOT NULL PRIMARY KEY,
  StatusName nvarchar(100) NULL,
  Display bit NULL,
  UserUpdate bit NULL
)
GO

CREATE TABLE dbo.sh_pk (
  RowID int IDENTITY(1,1) PRIMARY KEY,
  BomMode bit NULL,
  ItemNumber varchar(50) NULL,
  LineID int NULL,
  LocationID int NULL,
  OrderQty int NULL,
  PQty int NULL,
  RefNo nvarchar(100) NULL,
  StatusID int NULL,
  SerialID int NULL,
  LotID int NULL,
  DateRaised datetime2(2) NULL
)
GO

CREATE TABLE dbo.sj_jr_py (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  Amount decimal(19,5) NULL,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  DateRaised datetime2(2) NULL,
  InvoiceID int NULL,
  JrNo int NULL,
  Reference nvarchar(100) NULL,
  TrnTypeID int NULL
)
GO

CREATE TABLE dbo.sj_jr_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  BadValue decimal(19,5) NULL,
  ConversionRate decimal(19,6) NULL,
  DateRaised datetime2(2) NULL,
  Discount decimal(19,5) NULL,
  InvoiceNo nvarchar(100) NULL,
  JournalNo int NULL,
  LedgerRecordID int NULL,
  Net decimal(19,5) NULL,
  Posted bit NULL,
  Remaining decimal(19,5) NULL,
  Shipping decimal(19,5) NULL,
  Tax decimal(19,5) NULL,
  CurrencyID int NULL,
  ShipAddressID int NULL,
  ShipMethodID int NULL,
  MultiRate tinyint NULL,
  dsAddress bit NULL
)
GO

CREATE TABLE dbo.sj_rj_inv (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  InvoiceID int NULL,
  Notes nvarchar(max) NULL,
  Qty int NULL,
  UnitPrice decimal(19,5) NULL,
  NoteID int NULL,
  ItemNumber varchar(50) NULL,
  LocationID int NULL,
  ConversionRate decimal(19,6) NULL,
  InvoiceNo nvarchar(100) NULL
)
GO

CREATE TABLE dbo.sj_rj_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  DateRaised datetime2(2) NULL,
  Net decimal(19,5) NULL,
  Shipping decimal(19,5) NULL,
  Tax decimal(19,5) NULL,
  LedgerRecordID int NULL,
  Reference nvarchar(100) NULL,
  Notes nvarchar(max) NULL,
  ConversionRate decimal(19,6) NULL,
  CurrencyID int NULL,
  Posted bit NULL,
  JournalNo int NULL,
  Remaining decimal(19,5) NULL,
  InvoiceNo nvarchar(100) NULL
)
GO

CREATE TABLE dbo.sj_tx_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  InvoiceID int NULL,
  CodeID int NULL,
  LCodeID int NULL,
  Tax decimal(19,5) NULL,
  Taxable decimal(19,5) NULL,
  TaxRate decimal(19,5) NULL,
  LedgerRecordID int NULL,
  JournalNo int NULL,
  SourceID int NULL,
  CurrencyID int NULL,
  ConversionRate decimal(19,6) NULL,
  DateRaised datetime2(2) NULL,
  AccountID int NULL,
  Paid bit NOT NULL DEFAULT 0
)
GO

CREATE TABLE dbo.sl_acc (
  AccountID int IDENTITY(1,1) PRIMARY KEY,
  AccountName nvarchar(100) NULL,
  aPassWord nvarchar(100) NULL,
  Balance decimal(19,5) NULL,
  BBalance decimal(19,5) NULL,
  ConversionRate decimal(19,6) NULL,
  CreditLimit decimal(19,5) NULL,
  CurrencyID int NULL,
  DateRaised datetime2(2) NULL,
  Discount decimal(19,5) NULL,
  IsActive bit NULL,
  LastUpdated datetime2(2) NULL,
  LocCodeID int NULL,
  rBalance decimal(19,5) NULL,
  RegionID int NULL,
  ShipMethodID int NULL,
  StatusID int NULL,
  TaxNo nvarchar(100) NULL,
  TypeID int NULL,
  UserName nvarchar(100) NULL,
  Website nvarchar(100) NULL,
  LastLogin datetime2(2) NULL
)
GO

CREATE TABLE dbo.sl_trn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  BBalance decimal(19,5) NULL,
  BValue decimal(19,5) NULL,
  DateRaised datetime2(2) NULL,
  JournalNo int NULL,
  Reference nvarchar(100) NULL,
  TrnTypeID int NULL,
  Value decimal(19,5) NULL,
  ConversionRate decimal(19,6) NULL,
  Remaining decimal(19,5) NULL,
  Balance decimal(19,5) NULL
)
GO

CREATE TABLE dbo.sl_trn_rtn (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  NoteID int NULL,
  InvoiceID int NULL,
  Value decimal(19,5) NULL,
  DateRaised datetime2(2) NULL,
  JrNo int NULL,
  ConversionRate decimal(19,6) NULL,
  Reference nvarchar(100) NULL,
  TrnTypeID int NULL
)
GO

CREATE TABLE dbo.su_con (
  TransactionID int IDENTITY(1,1) PRIMARY KEY,
  AccountID int NULL,
  ContractNo nvarchar(100) NULL,
  ItemNumber varchar(50) NULL,
  MinQty int NULL,
  UnitPrice decimal(19,5) NULL,
  LeadTime int NULL,
  DefaultContract bit NULL,
  uomID int NULL,
  DateRaised datetime2(2) NULL,
  LastUpdated datetime2(2) NULL
)
GO

CREATE TABLE dbo.su_types (
  TypeID int IDENTITY(1,1) PRIMARY KEY,
  TypeName nvarchar(100) NULL
)
GO

CREATE TABLE dbo.us_page (
  CodeID int NOT NULL PRIMARY KEY,
  Code nvarchar(100) NULL,
  CodeName nvarchar(100) NULL
)
GO

CREATE TABLE dbo.us_rolep (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  CodeID int NULL,
  RoleID int NULL
)
GO

CREATE TABLE dbo.us_roles (
  RoleID int IDENTITY(1,1) PRIMARY KEY,
  DateRaised datetime2(2) NULL,
  RoleName nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL
)
GO

CREATE TABLE dbo.us_users (
  UserID int NOT NULL PRIMARY KEY,
  DateCreated datetime2(2) NULL,
  FirstName nvarchar(100) NULL,
  ImageID nvarchar(255) NULL,
  LastLogin datetime2(2) NULL,
  LastName nvarchar(100) NULL,
  LastUpdated datetime2(2) NULL,
  RoleID int NULL,
  TypeID int NULL,
  UserImage varbinary(max) NULL,
  UserName nvarchar(100) NULL,
  UserPassword nvarchar(255) NULL
)
GO

CREATE TABLE dbo.app_lbl_gen (
  Code varchar(30) NOT NULL PRIMARY KEY,
  Label nvarchar(100) NULL
)
GO

-- Stock reserved for a job at a location (inv_sf.RStock holds the location's total).
CREATE TABLE dbo.pln_resrv (
  RecordID int IDENTITY(1,1) PRIMARY KEY,
  JobNoID int NULL,
  LocationID int NULL,
  ItemNumber varchar(50) NULL,
  Qty int NULL,
  isComp bit NULL,
  DateRaised datetime2(2) NULL
)
GO
