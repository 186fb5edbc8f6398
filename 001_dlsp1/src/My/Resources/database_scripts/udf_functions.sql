-- Scalar functions the data layer's SQL calls. Labels come from app_lbl_gen.
CREATE FUNCTION dbo.str_label_gen (@Code varchar(30))
RETURNS nvarchar(100)
AS
BEGIN
  RETURN isnull((SELECT Label FROM dbo.app_lbl_gen WHERE Code = @Code), @Code)
END
GO
CREATE FUNCTION dbo.str_change_log (@Code varchar(30))
RETURNS nvarchar(150)
AS
BEGIN
  RETURN dbo.str_label_gen(@Code) + ' ' + convert(varchar(10), getdate(), 120)
END
GO
CREATE FUNCTION dbo.str_order_mgt (@Code varchar(30))
RETURNS nvarchar(50)
AS
BEGIN
  RETURN dbo.str_label_gen(@Code)
END
GO
CREATE FUNCTION dbo.str_order_types (@OrderSourceID int)
RETURNS nvarchar(100)
AS
BEGIN
  RETURN dbo.str_label_gen('ORDERSOURCE' + convert(varchar(10), @OrderSourceID))
END
GO
CREATE FUNCTION dbo.str_alternate_locs (@LocationID int)
RETURNS nvarchar(100)
AS
BEGIN
  RETURN isnull((SELECT TOP 1 Label FROM dbo.app_lbl_str3 WHERE TypeID = 1 AND CodeID = @LocationID), dbo.str_label_gen('NF'))
END
GO
CREATE FUNCTION dbo.fnc_datefromparts (@Yr int, @Mth int, @MthDay int)
RETURNS date
AS
BEGIN
  RETURN dateadd(day, @MthDay - 1, dateadd(month, @Mth - 1, dateadd(year, @Yr - 1900, convert(date, '19000101'))))
END
GO
CREATE FUNCTION dbo.str_datefromparts_wkDay (@Yr int, @Mth int, @MthDay int)
RETURNS nvarchar(20)
AS
BEGIN
  RETURN left(datename(weekday, dbo.fnc_datefromparts(@Yr, @Mth, @MthDay)), 3) + ' ' + convert(varchar(2), @MthDay)
END
GO
CREATE FUNCTION dbo.str_mthname_abrv (@Mth int)
RETURNS nvarchar(3)
AS
BEGIN
  RETURN left(datename(month, dateadd(month, @Mth - 1, convert(date, '19000101'))), 3)
END
GO
-- A divisor that is never zero.
CREATE FUNCTION dbo.fnc_int_isZero (@Value int)
RETURNS int
AS
BEGIN
  RETURN CASE WHEN isnull(@Value, 0) = 0 THEN 1 ELSE @Value END
END
GO
-- Stock at @tillDate: today's stock less the signed movements logged after it.
CREATE FUNCTION dbo.fnc_cls_stk_offset (@tillDate datetime2(2), @ItemNumber varchar(50), @Stock int)
RETURNS int
AS
BEGIN
  RETURN isnull(@Stock, 0) - isnull((SELECT sum(Qty) FROM dbo.ar_inv_mov WHERE ItemNumber = @ItemNumber AND DateLogged > @tillDate), 0)
END
GO
-- Average unit value at @tillDate: the last snapshot up to that date, else the current value.
CREATE FUNCTION dbo.fnc_inv_avgval_offset (@tillDate datetime2(2), @ItemNumber varchar(50), @Stock int, @AvgVal decimal(19,5))
RETURNS decimal(19,5)
AS
BEGIN
  RETURN isnull((SELECT TOP 1 AvgVal FROM dbo.ar_inv_avg WHERE ItemNumber = @ItemNumber AND DateRaised <= @tillDate ORDER BY DateRaised DESC), @AvgVal)
END
GO
