-- The chart of accounts a new company starts with, the transaction types and the default
-- accounts (gl_defaults) that postings look up by TaskName.
-- Account types as the program reads them: 1 to 4 make the profit and loss (1 and 3 the gross
-- profit; receipts list type 2 accounts, expense payments type 4), 9 and 10 are bank and credit card.
INSERT dbo.gl_types (TypeID, TypeDesc, LowerLimit, UpperLimit) VALUES
  (1, N'Sales', 4000, 4899), (2, N'Other Income', 4900, 4999), (3, N'Purchases and Direct Expenses', 5000, 6999),
  (4, N'Overheads', 7000, 9999), (5, N'Fixed Assets', 1, 999), (6, N'Current Assets', 1000, 1199),
  (7, N'Current Liabilities', 2000, 2899), (8, N'Capital and Reserves', 3000, 3999), (9, N'Bank', 1200, 1999),
  (10, N'Credit Card', 2900, 2999)
-- Codes 1 to 14 are Enum2.glTrnTypes; up to 15 they are the program's own, above 15 the user's
-- bank transaction types.
INSERT dbo.gl_trn_types (CodeID, Code, CodeName) VALUES
  (1, 'SUM', N'Summary Transfer'), (2, 'BDT', N'Bad Debt'), (3, 'JNL', N'Journal'),
  (4, 'INV', N'Invoice'), (5, 'OPB', N'Opening Balance'), (6, 'GPR', N'Gross Profit'),
  (7, 'NPR', N'Net Profit'), (8, 'TRF', N'Transfer'), (9, 'EPD', N'Early Payment Discount'),
  (10, 'RVP', N'Reverse Payment'), (11, 'VCR', N'Sales Voucher'), (12, 'RTN', N'Return Note'),
  (13, 'REF', N'Refund'), (14, 'XPY', N'XPay'), (15, 'DSC', N'Sales Discount'),
  (16, 'PAY', N'Payment')
INSERT dbo.gl_acc (AccountID, AccountName, AccountTypeID, Balance, IsActive, DateCreated, LastUpdated) VALUES
  (1001, N'Stock', 6, 0, 1, getdate(), getdate()), (1002, N'Work in Progress', 6, 0, 1, getdate(), getdate()),
  (1100, N'Debtors Control', 6, 0, 1, getdate(), getdate()), (1200, N'Bank Current Account', 9, 0, 1, getdate(), getdate()),
  (2100, N'Creditors Control', 7, 0, 1, getdate(), getdate()), (2200, N'Output Tax', 7, 0, 1, getdate(), getdate()),
  (2201, N'Input Tax', 7, 0, 1, getdate(), getdate()), (3000, N'Opening Balances', 8, 0, 1, getdate(), getdate()),
  (3200, N'Profit and Loss', 8, 0, 1, getdate(), getdate()), (4000, N'Sales', 1, 0, 1, getdate(), getdate()),
  (4001, N'Sales Returns', 1, 0, 1, getdate(), getdate()), (4002, N'Sales Shipping', 1, 0, 1, getdate(), getdate()),
  (4003, N'Sales Vouchers', 1, 0, 1, getdate(), getdate()), (4900, N'Other Sales', 2, 0, 1, getdate(), getdate()),
  (5000, N'Purchases', 3, 0, 1, getdate(), getdate()), (5001, N'Purchase Returns', 3, 0, 1, getdate(), getdate()),
  (5002, N'Purchase Shipping', 3, 0, 1, getdate(), getdate()), (5900, N'Other Purchases', 3, 0, 1, getdate(), getdate()),
  (6000, N'Discounts Allowed', 3, 0, 1, getdate(), getdate()), (6001, N'Promotional Discounts', 3, 0, 1, getdate(), getdate()),
  (6002, N'Discounts Received', 3, 0, 1, getdate(), getdate()), (7900, N'Bad Debts', 4, 0, 1, getdate(), getdate()),
  (7901, N'Exchange Gains', 4, 0, 1, getdate(), getdate()), (7902, N'Exchange Losses', 4, 0, 1, getdate(), getdate()),
  (7903, N'Unrealised Exchange Gains and Losses', 4, 0, 1, getdate(), getdate())
INSERT dbo.gl_defaults (TaskName, CLabel, AccountID, DateRaised) VALUES
  ('Debtors', N'Debtors control', 1100, getdate()), ('Creditors', N'Creditors control', 2100, getdate()),
  ('OutputTax', N'Tax on sales', 2200, getdate()), ('InputTax', N'Tax on purchases', 2201, getdate()),
  ('Sales', N'Sales', 4000, getdate()), ('Sales-Other', N'Other sales', 4900, getdate()),
  ('Sales-Returns', N'Sales returns', 4001, getdate()), ('Sales-Shipping', N'Shipping charged', 4002, getdate()),
  ('Sales-Vouchers', N'Sales vouchers', 4003, getdate()), ('Purchasing-Direct', N'Purchases', 5000, getdate()),
  ('Purchasing-Returns', N'Purchase returns', 5001, getdate()), ('Purchasing-Shipping', N'Shipping paid', 5002, getdate()),
  ('Purchases-Other', N'Other purchases', 5900, getdate()), ('Discount-Allowed', N'Early payment discount allowed', 6000, getdate()),
  ('Discount-Promotions', N'Promotional discounts', 6001, getdate()), ('Discount-Received', N'Discount received', 6002, getdate()),
  ('Bad-Debts', N'Bad debts written off', 7900, getdate()), ('ForeignExchangeGain', N'Exchange gains', 7901, getdate()),
  ('ForeignExchangeLoss', N'Exchange losses', 7902, getdate()), ('ForeignExchangeGainLossUnrealised', N'Unrealised exchange gains and losses', 7903, getdate()),
  ('Opening-Balance', N'Opening balances', 3000, getdate()), ('OpeningStock', N'Opening stock', 1001, getdate()),
  ('WorkInProgress-OpeningStock', N'Opening work in progress', 1002, getdate()), ('ProfitLoss', N'Profit and loss', 3200, getdate())
GO
