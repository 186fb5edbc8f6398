-- Rows a new database needs before the first screen opens: labels, statuses and code lists.
INSERT dbo.app_lbl_gen (Code, Label) VALUES
  ('NF', N'-'), ('NA', N'N/A'),
  ('PICKREMOVE', N'Removed from pick list'), ('BOREINSTATE', N'Back order reinstated'),
  ('BOMREMOVE', N'Removed from assembly'), ('BATCHADD', N'Added to batch'),
  ('QTYINCREASED', N'Quantity increased'), ('QTYDECREASED', N'Quantity decreased'),
  ('BOMITEMADDED', N'Component added'), ('BOMITEMREMOVE', N'Component removed'), ('ACCOUNTDEL', N'Account deleted'),
  ('PARENTSALEITEM', N'SALES ORDER'), ('PARENTSTOCKORDERITEM', N'STOCK ORDER'),
  ('ORDERSOURCE100', N'Stock'), ('ORDERSOURCE200', N'Assembly'), ('ORDERSOURCE201', N'Sales')
INSERT dbo.app_info (Property, Value, Value2, Value3) VALUES ('JR_AGE', 30, 30, getdate())
-- TypeID 1 alternate stock locations, 2 stock valuation methods, 3 address types.
INSERT dbo.app_lbl_str3 (TypeID, CodeID, Label) VALUES
  (1, -1, N'Non Stock'), (1, -2, N'Drop Shipped'), (1, -3, N'Direct Issue'), (1, -4, N'Stock Issue'), (1, -99, N'Warehouse Sales'),
  (2, 1, N'Average Cost'), (2, 2, N'Standard Cost'),
  (3, 1, N'Invoice'), (3, 2, N'Purchasing'), (3, 3, N'Sales'), (3, 4, N'Shipping')
INSERT dbo.app_lbl_views (CodeID, Label) VALUES (1, N'Main'), (2, N'Front'), (3, N'Back'), (4, N'Side'), (5, N'Detail')
INSERT dbo.pro_st (StatusID, StatusName, Display, UserUpdate) VALUES
  (1, N'New', 1, 0), (2, N'Waiting Supplier', 1, 0), (3, N'Open', 1, 1), (5, N'Shipped', 0, 0), (12, N'In Progress', 0, 0),
  (13, N'Closed', 0, 0), (16, N'Converted', 0, 0), (20, N'On Hold', 1, 1), (21, N'Invoiced', 0, 0), (22, N'Active', 0, 0),
  (23, N'Inactive', 0, 0), (25, N'Acknowledged', 1, 1), (31, N'Orphaned', 1, 0), (34, N'Available', 0, 0),
  (35, N'On Pick List', 1, 0), (99, N'Completed', 1, 0)
-- BuildBuy of items, jobs and completed lines: 0 build, 1 buy, 2 from stock.
INSERT dbo.inv_bb (BuildBuyID, BuildBuy) VALUES (0, N'Build'), (1, N'Buy'), (2, N'Stock')
INSERT dbo.inv_loc_ty (LocationTypeID, LocationCode, LocationType) VALUES (1, N'INV', N'Inventory'), (2, N'QA', N'Quality Assurance'), (3, N'HLD', N'Hold'), (4, N'EXT', N'External')
INSERT dbo.inv_lvl (LevelsID, Levels) VALUES (1, N'Top Level'), (2, N'Sub Assembly'), (3, N'Component'), (4, N'Raw Material')

-- Enum2.InventoryTrnTypes (4 is not used).
INSERT dbo.inv_trn_ty (TransactionTypeID, TransactionType) VALUES
  (1, N'Stock Take'), (2, N'Stock Issue'), (3, N'Order Completed'), (5, N'Transfer'), (6, N'Ship'),
  (7, N'Returns'), (8, N'Warehouse Sales'), (9, N'Distribution'), (10, N'Raw Material Issue')
INSERT dbo.oe_ty (OrderTypeID, OrderType) VALUES (1, N'Sales Order'), (2, N'Distribution'), (3, N'Warranty'), (4, N'Service'), (5, N'Warehouse Sales')
INSERT dbo.inv_uom (uomDescription, uomMultiple, LastUpdated, TypeID, parentID) VALUES (N'Each', 1, getdate(), 1, 1)
INSERT dbo.inv_sp_ty (TypeName) VALUES (N'Standard')
INSERT dbo.su_types (TypeName) VALUES (N'Standard')
INSERT dbo.inv_ty (ParentCategoryID, Category) VALUES (0, N'General')
-- The roles the program checks: 2 Administrator, 3 Operations, 4 Inventory.
SET IDENTITY_INSERT dbo.us_roles ON
INSERT dbo.us_roles (RoleID, RoleName, DateRaised) VALUES (2, N'Administrator', getdate()), (3, N'Operations', getdate()), (4, N'Inventory', getdate())
SET IDENTITY_INSERT dbo.us_roles OFF
-- The captions of CLabels (Code is its function's name; TypeID 1 Shipping, 2 Accounts, 3 Sales, 4 Purchasing),
-- which the Custom Labels tab lets the company rename (LabelUD).
INSERT dbo.cmp_clabels (Code, LabelD, TypeID, LastUpdated) VALUES
  (N'AccountInvoiceStatement', N'Invoice Statement', 2, getdate()),
  (N'AccountStatement', N'Account Statement', 2, getdate()),
  (N'BalanceBroughtForward', N'Balance Brought Forward', 2, getdate()),
  (N'BankInvoicePayment', N'Invoice Payment', 2, getdate()), (N'BankOtherPayments', N'Other Payments', 2, getdate()),
  (N'BankOtherReceipts', N'Other Receipts', 2, getdate()), (N'CreditNote', N'Credit Note', 2, getdate()),
  (N'DebitNote', N'Debit Note', 2, getdate()), (N'InvoiceToAddress', N'Invoice To', 3, getdate()),
  (N'PackingSlip', N'Packing Slip', 1, getdate()), (N'PurchaseOrder', N'Purchase Order', 4, getdate()),
  (N'PurchaseOrderStatus', N'Purchase Order Status', 4, getdate()),
  (N'PurchasingReceivingNote', N'Goods Received Note', 4, getdate()),
  (N'SalesConsignment', N'Consignment Note', 1, getdate()), (N'SalesInvoiceTitle', N'Sales Invoice', 2, getdate()),
  (N'SalesOrderAcknowledgmentPDF', N'Sales Order Acknowledgment', 3, getdate()),
  (N'SalesOrderReceipt', N'Sales Order Receipt', 3, getdate()),
  (N'SalesOrderStatus', N'Sales Order Status', 3, getdate()), (N'SalesQuotation', N'Quotation', 3, getdate()),
  (N'ShipCharge', N'Shipping Charge', 1, getdate()), (N'ShipMethod', N'Ship Method', 1, getdate()),
  (N'ShipNotification', N'Shipping Notification', 1, getdate()), (N'ShipPacks', N'Packs', 1, getdate()),
  (N'ShipPallets', N'Pallets', 1, getdate()), (N'ShipToAddress', N'Ship To', 1, getdate()),
  (N'ShipTrackNo', N'Tracking No', 1, getdate()), (N'ShipTypeOfGoods', N'Type of Goods', 1, getdate())
GO
-- The checks of UserPermissions, by name, and the roles they let through (the Role Permissions tree).
INSERT dbo.us_page (CodeID, Code, CodeName) VALUES
  (1, N'CompanySettingsUpdate', N'Company settings update'), (2, N'CurrencySettingsUpdate', N'Currency settings update'),
  (3, N'TaxSettingsUpdate', N'Tax settings update'), (4, N'isAdministrator', N'Administrator'), (5, N'isInventory', N'Inventory role: dispatch records refused'),
  (6, N'UserSettingsUpdate', N'User settings update'), (7, N'BankAndGLUpdates', N'Bank and GL updates'),
  (8, N'NavigateCompanyAdministration', N'Company administration')
INSERT dbo.us_rolep (CodeID, RoleID) VALUES (1, 2), (2, 2), (3, 2), (4, 2), (6, 2), (7, 2), (8, 2), (5, 4)
GO
-- The built-in user (TypeID 1), which UserUpdate never deletes, under the name the sign-in offers a new database.
INSERT dbo.us_users (UserID, UserName, FirstName, LastName, RoleID, TypeID, DateCreated, LastUpdated) VALUES (1, N'Administrator', N'System', N'Administrator', 2, 1, getdate(), getdate())
GO
