-- The chart of accounts a new company starts with, the transaction types and the default
-- accounts (gl_defaults) that postings look up by TaskName.
INSERT dbo.gl_types (TypeID, TypeDesc, LowerLimit, UpperLimit) VALUES
  (1, N'Fixed Assets', 1, 999), (2, N'Current Assets', 1000, 1999), (3, N'Current Liabilities', 2000, 2999),
  (4, N'Capital and Reserves', 3000, 3999), (5, N'Sales', 4000, 4999), (6, N'Purchases', 5000, 5999),
  (7, N'Direct Expenses', 6000, 6999), (8, N'Overheads', 7000, 9999)
INSERT dbo.gl_trn_types (CodeID, Code, CodeName, DateRaised) VALUES
  (1, 'INV', N'Invoice', getdate()), (2, 'PAY', N'Payment', getdate()), (3, 'JNL', N'Journal', getdate()),
  (4, 'RTN', N'Return Note', getdate()), (5, 'REF', N'Refund', getdate()), (6, 'RVP', N'Reverse Payment', getdate()),
  (7, 'BDT', N'Bad Debt', getdate()), (8, 'TRF', N'Transfer', getdate()), (9, 'OPB', N'Opening Balance', getdate()),
  (10, 'SUM', N'Summary Transfer', getdate()), (11, 'EPD', N'Early Payment Discount', getdate()),
  (12, 'VCR', N'Sales Voucher', getdate()), (13, 'GPR', N'Gross Profit', getdate()), (14, 'NPR', N'Net Profit', getdate()),
  (15, 'DSC', N'Sales Discount', getdate())
INSERT dbo.gl_acc (AccountID, AccountName, AccountTypeID, Balance, IsActive, DateCreated, LastUpdated) VALUES
  (1001, N'Stock', 2, 0, 1, getdate(), getdate()), (1002, N'Work in Progress', 2, 0, 1, getdate(), getdate()),
  (1100, N'Debtors Control', 2, 0, 1, getdate(), getdate()), (1200, N'Bank Current Account', 2, 0, 1, getdate(), getdate()),
  (2100, N'Creditors Control', 3, 0, 1, getdate(), getdate()), (2200, N'Output Tax', 3, 0, 1, getdate(), getdate()),
  (2201, N'Input Tax', 3, 0, 1, getdate(), getdate()), (3000, N'Opening Balances', 4, 0, 1, getdate(), getdate()),
  (3200, N'Profit and Loss', 4, 0, 1, getdate(), getdate()), (4000, N'Sales', 5, 0, 1, getdate(), getdate()),
  (4001, N'Sales Returns', 5, 0, 1, getdate(), getdate()), (4002, N'Sales Shipping', 5, 0, 1, getdate(), getdate()),
  (4003, N'Sales Vouchers', 5, 0, 1, getdate(), getdate()), (4900, N'Other Sales', 5, 0, 1, getdate(), getdate()),
  (5000, N'Purchases', 6, 0, 1, getdate(), getdate()), (5001, N'Purchase Returns', 6, 0, 1, getdate(), getdate()),
  (5002, N'Purchase Shipping', 6, 0, 1, getdate(), getdate()), (5900, N'Other Purchases', 6, 0, 1, getdate(), getdate()),
  (6000, N'Discounts Allowed', 7, 0, 1, getdate(), getdate()), (6001, N'Promotional Discounts', 7, 0, 1, getdate(), getdate()),
  (6002, N'Discounts Received', 7, 0, 1, getdate(), getdate()), (7900, N'Bad Debts', 8, 0, 1, getdate(), getdate()),
  (7901, N'Exchange Gains', 8, 0, 1, getdate(), getdate()), (7902, N'Exchange Losses', 8, 0, 1, getdate(), getdate()),
  (7903, N'Unrealised Exchange Gains and Losses', 8, 0, 1, getdate(), getdate())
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
