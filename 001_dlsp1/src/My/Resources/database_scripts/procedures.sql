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
  RETURN
END
GO

CREATE PROCEDURE dbo.add_load
  @SourceID tinyint,
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.add_load_ID
  @AddressID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.admin_attribute_delete_verify
  @AttributeTypeID int,
  @Attribute varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.admin_attribute_plant_delete
  @AttributeTypeID int,
  @Attribute varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.admin_attribute_plant_insert
  @attributename varchar(255),
  @tablename varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.admin_delete
  @CodeID int,
  @Attribute varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.bm_assy_nos
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.bm_basic
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.bm_childitems
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.cp_details
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.cu_act_sales
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.cu_attributes_load
  @Count bit
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.cu_newcontr_test
  @ContractNo nvarchar(255),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.cu_record_delete
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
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
  @ElapsedHours int,
  @NetCost decimal(19,5)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_act_sum
  @todayFrom datetime2(2),
  @yesterdayFrom datetime2(2),
  @yesterdayTill datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_attributes_load
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_cjr_load
  @AccountID int,
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_ledgerLog_load
  @AccountID int,
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_rpt_bal
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_rpt_balsh_load
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_rpt_bd
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_rpt_gl_load
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @TypeID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_rpt_prls_load
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_rpt_topost
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_rpt_trading_load
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_rpt_trb_load
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.gl_sh_load
  @IssueID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.int_inv_ord_hdr
  @ItemNumber varchar(50) = NULL
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_admin_edit_load
  @Count int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_admin_nonedit_load
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_alt_sources_load
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_build_m_load
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_cat_br_load
  @CategoryID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_cat_load
  @ItemNumber varchar(50),
  @PriceTypeID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_in_match
  @str varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_no_locations
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_order_details
  @ItemNumber varchar(50),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_order_details2
  @ItemNumber varchar(50),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_rpt_attrib
  @typeclassmatID int,
  @TypeClassMat varchar(255)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_rpt_av
  @filterBy varchar(255),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_rpt_fi
  @filterBy varchar(255),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_rpt_li
  @filterBy varchar(255),
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_source_load
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_sp_percent_update
  @CategoryID int,
  @PriceTypeID int,
  @Percentage decimal(19,5)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.inv_sro_update
  @ItemNumber varchar(50),
  @ReOrderLevel int,
  @ReOrderQty int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.mas_pln_load
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_ack_load_count
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_ack_load_cu
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_act_sum
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_attributes_load
  @Count bit
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_contract_check
  @AccountID int,
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_line_delete
  @WorkOrderID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_quo_itemsload
  @RecordID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_quo_nc_update
  @RecordID int,
  @LastContacted datetime2(2),
  @Delete int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_sp_act_sum
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.oe_sp_act_sum2
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.pj_os_index
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pj_os_inv_load
  @AccountID int,
  @tillDays int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pl_act_sum
  @todayFrom datetime2(2),
  @yesterdayFrom datetime2(2),
  @yesterdayTill datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pl_attributes
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.pl_inv_load
  @RecordID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pl_ledgerlog_load
  @AccountID int,
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.pl_rpt_dc
  @days int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.plant_attributes_load
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.plant_details
  @PlantID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.plant_details_wrc_load
  @PlantID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.pln_assy_rmdr
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pln_batch_alloc_rem
  @JobNoID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pln_inv_sa_rem
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pln_job_status
  @JobNoID int,
  @NewStatusID tinyint
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pln_job_unload
  @JobNoID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pln_jobno_delete
  @JobNoID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pln_line_qtyupdate
  @JobNoID int,
  @NewQty int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.pln_pro_rawmat_load
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.pln_resrv_lines_load
  @WorkOrderID int,
  @LinesFilter int,
  @Refresh bit
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.po_ordersvalue_index
  @ShowPrintedList bit,
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_bght_itemty
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_bght_load2
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_bght_load_ct
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_bght_reg
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_comp_batch_load
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_desp_item
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_desp_itemty
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_desp_reg
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_desp_ty
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_desp_us
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_gp_load
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_oer_load_ct
  @DateFrom datetime2(2),
  @DateTill datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_pro_batch_load
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @ItemNumber varchar(50)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.rpt_receiving_items
  @fromDate datetime2(2),
  @tillDate datetime2(2),
  @AccountID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.sh_act_sum
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.sh_pk_ser
  @RowID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.sj_os_index
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.sj_os_inv_load
  @AccountID int,
  @tillDays int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.sl_act_sum
  @todayFrom datetime2(2),
  @yesterdayFrom datetime2(2),
  @yesterdayTill datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.sl_inv_load
  @RecordID int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.sl_ledgerlog_load
  @AccountID int,
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.sl_rpt_cc
  @days int
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.su_act_receiving
  @fromDate datetime2(2),
  @tillDate datetime2(2)
AS
BEGIN
  SET NOCOUNT ON
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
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
  RETURN
END
GO

CREATE PROCEDURE dbo.user_verify
  @UserName nvarchar(255),
  @updateLogin bit
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO

CREATE PROCEDURE dbo.users_load
AS
BEGIN
  SET NOCOUNT ON
  RETURN
END
GO
