-- The database's own functions and procedures that the pricing module calls.

-- The ID of another active period of the header that overlaps the range [@EffectiveDate, @EndDate)
-- without being that very range; 0 when there is none.
CREATE FUNCTION dbo.Pricing_MultiRanges_Exist (@PricingHeaderID BIGINT, @EffectiveDate DATETIME, @EndDate DATETIME)
RETURNS BIGINT
AS
BEGIN
    RETURN ISNULL((SELECT TOP 1 PED.ID FROM PricingEffectiveDate PED
        WHERE PED.PricingHeaderID = @PricingHeaderID AND PED.Active = 1
          AND PED.EffectiveDate < @EndDate AND PED.EndDate > @EffectiveDate
          AND NOT (PED.EffectiveDate = @EffectiveDate AND PED.EndDate = @EndDate)
        ORDER BY PED.EffectiveDate), 0)
END
GO

-- A cost per base unit of the product as a cost per unit of measure @UOMID.
CREATE FUNCTION dbo.ConvertToProductUOM (@ProductID BIGINT, @UOMID BIGINT, @Value DECIMAL(18,6))
RETURNS DECIMAL(18,6)
AS
BEGIN
    RETURN @Value * ISNULL((SELECT TOP 1 CASE WHEN PAU.ConversionQty = 0 THEN 1 ELSE PAU.ConversionQty END
        FROM ProdAltUOM PAU WHERE PAU.ProductID = @ProductID AND PAU.UOMID = @UOMID ORDER BY PAU.Active DESC), 1)
END
GO

-- A cost per unit of measure @UOMID as a cost per base unit of the product.
CREATE FUNCTION dbo.ConvertFromProductUOM (@ProductID BIGINT, @UOMID BIGINT, @Value DECIMAL(18,6))
RETURNS DECIMAL(18,6)
AS
BEGIN
    RETURN @Value / ISNULL((SELECT TOP 1 CASE WHEN PAU.ConversionQty = 0 THEN 1 ELSE PAU.ConversionQty END
        FROM ProdAltUOM PAU WHERE PAU.ProductID = @ProductID AND PAU.UOMID = @UOMID ORDER BY PAU.Active DESC), 1)
END
GO

-- The active period, in force on @SearchDate, of the best header of the pricing code for the twelve
-- table IDs: a header's table ID matches when it equals the one asked for or is 0 (any); the header
-- with the most specific (non-zero) table IDs wins, then the latest start.
CREATE FUNCTION GetDebtorPricingHeader (@PricingCodeID BIGINT,
    @TableID_1 BIGINT, @TableID_2 BIGINT, @TableID_3 BIGINT, @TableID_4 BIGINT, @TableID_5 BIGINT, @TableID_6 BIGINT,
    @TableID_7 BIGINT, @TableID_8 BIGINT, @TableID_9 BIGINT, @TableID_10 BIGINT, @TableID_11 BIGINT, @TableID_12 BIGINT,
    @SearchDate DATETIME)
RETURNS TABLE
AS
RETURN (
    SELECT TOP 1 PED.* FROM PricingHeader PH
    INNER JOIN PricingEffectiveDate PED ON PED.PricingHeaderID = PH.ID
    WHERE PH.PricingCodeID = @PricingCodeID AND PED.Active = 1
      AND PED.EffectiveDate <= @SearchDate AND PED.EndDate > @SearchDate
      AND (PH.PricingTableID_1 = @TableID_1 OR PH.PricingTableID_1 = 0) AND (PH.PricingTableID_2 = @TableID_2 OR PH.PricingTableID_2 = 0)
      AND (PH.PricingTableID_3 = @TableID_3 OR PH.PricingTableID_3 = 0) AND (PH.PricingTableID_4 = @TableID_4 OR PH.PricingTableID_4 = 0)
      AND (PH.PricingTableID_5 = @TableID_5 OR PH.PricingTableID_5 = 0) AND (PH.PricingTableID_6 = @TableID_6 OR PH.PricingTableID_6 = 0)
      AND (PH.PricingTableID_7 = @TableID_7 OR PH.PricingTableID_7 = 0) AND (PH.PricingTableID_8 = @TableID_8 OR PH.PricingTableID_8 = 0)
      AND (PH.PricingTableID_9 = @TableID_9 OR PH.PricingTableID_9 = 0) AND (PH.PricingTableID_10 = @TableID_10 OR PH.PricingTableID_10 = 0)
      AND (PH.PricingTableID_11 = @TableID_11 OR PH.PricingTableID_11 = 0) AND (PH.PricingTableID_12 = @TableID_12 OR PH.PricingTableID_12 = 0)
    ORDER BY CASE WHEN PH.PricingTableID_1 <> 0 THEN 1 ELSE 0 END + CASE WHEN PH.PricingTableID_2 <> 0 THEN 1 ELSE 0 END
        + CASE WHEN PH.PricingTableID_3 <> 0 THEN 1 ELSE 0 END + CASE WHEN PH.PricingTableID_4 <> 0 THEN 1 ELSE 0 END
        + CASE WHEN PH.PricingTableID_5 <> 0 THEN 1 ELSE 0 END + CASE WHEN PH.PricingTableID_6 <> 0 THEN 1 ELSE 0 END
        + CASE WHEN PH.PricingTableID_7 <> 0 THEN 1 ELSE 0 END + CASE WHEN PH.PricingTableID_8 <> 0 THEN 1 ELSE 0 END
        + CASE WHEN PH.PricingTableID_9 <> 0 THEN 1 ELSE 0 END + CASE WHEN PH.PricingTableID_10 <> 0 THEN 1 ELSE 0 END
        + CASE WHEN PH.PricingTableID_11 <> 0 THEN 1 ELSE 0 END + CASE WHEN PH.PricingTableID_12 <> 0 THEN 1 ELSE 0 END DESC,
        PED.EffectiveDate DESC
)
GO

-- The finished products at the top of the bills of materials above formula @FormulaID: its own
-- products, then the products of every active formula that uses one of them as a line, and so on;
-- those that no active formula uses as a line.
CREATE FUNCTION dbo.GetTopLevelFinishedProducts (@FormulaID BIGINT)
RETURNS TABLE
AS
RETURN
    WITH Made (ProductID) AS (
        SELECT FP.ProductID FROM FML_FormulaProduct FP WHERE FP.FormulaID = @FormulaID
        UNION ALL
        SELECT FP.ProductID FROM Made
        INNER JOIN FML_FormulaLine FL ON FL.ProductID = Made.ProductID
        INNER JOIN FML_Formula F ON F.ID = FL.FormulaID AND F.Active = 1
        INNER JOIN FML_FormulaProduct FP ON FP.FormulaID = F.ID
    )
    SELECT DISTINCT Made.ProductID FROM Made
    WHERE NOT EXISTS (SELECT FL.ID FROM FML_FormulaLine FL INNER JOIN FML_Formula F ON F.ID = FL.FormulaID
                      WHERE F.Active = 1 AND FL.ProductID = Made.ProductID)
GO

-- Saving the range [@EffectiveDate, @EndDate) into header @PricingHeaderID, step 1: a period that
-- holds the whole range is split, its part after the range becoming a copy (with its quantity breaks).
CREATE PROCEDURE dbo.Pricing_MultiRanges_Create2ndRecordFromExisting @PricingHeaderID BIGINT, @EffectiveDate DATETIME, @EndDate DATETIME
AS
BEGIN
    DECLARE @ExistingID BIGINT
    DECLARE @NewID BIGINT
    SELECT @ExistingID = ID FROM PricingEffectiveDate
    WHERE PricingHeaderID = @PricingHeaderID AND EffectiveDate < @EffectiveDate AND EndDate > @EndDate
    IF @ExistingID IS NOT NULL
    BEGIN
        INSERT INTO PricingEffectiveDate (PricingHeaderID, EffectiveDate, EndDate, ReviewDate, FixedValue, MinimumValue, Active, CreatedByID, DateCreated,
            UpdatedByID, DateUpdated, Notes, SupplierID, ClaimAmount, MaximumQtyTypeEnum, MaximumQty)
        SELECT PricingHeaderID, @EndDate, EndDate, ReviewDate, FixedValue, MinimumValue, Active, CreatedByID, GETDATE(),
            UpdatedByID, GETDATE(), Notes, SupplierID, ClaimAmount, MaximumQtyTypeEnum, MaximumQty
        FROM PricingEffectiveDate WHERE ID = @ExistingID
        SET @NewID = @@IDENTITY
        INSERT INTO PricingQuantityBreak (PricingEffectiveDateID, QtyFrom, QtyTo, FixedValue, ValuePerUnit)
        SELECT @NewID, QtyFrom, QtyTo, FixedValue, ValuePerUnit FROM PricingQuantityBreak WHERE PricingEffectiveDateID = @ExistingID
    END
END
GO

-- Step 2: a period that starts before the range and runs into it now ends where the range starts;
-- one that starts inside the range and runs past it now starts where the range ends.
CREATE PROCEDURE dbo.Pricing_MultiRanges_UpdateExistingStartAndEndDate @PricingHeaderID BIGINT, @EffectiveDate DATETIME, @EndDate DATETIME
AS
BEGIN
    UPDATE PricingEffectiveDate SET EndDate = @EffectiveDate, DateUpdated = GETDATE()
    WHERE PricingHeaderID = @PricingHeaderID AND EffectiveDate < @EffectiveDate AND EndDate > @EffectiveDate
    UPDATE PricingEffectiveDate SET EffectiveDate = @EndDate, DateUpdated = GETDATE()
    WHERE PricingHeaderID = @PricingHeaderID AND EffectiveDate >= @EffectiveDate AND EffectiveDate < @EndDate AND EndDate > @EndDate
END
GO

-- Step 3: the periods that lie within the range go, with their quantity breaks.
CREATE PROCEDURE dbo.Pricing_MultiRanges_DeleteOverlaping @PricingHeaderID BIGINT, @EffectiveDate DATETIME, @EndDate DATETIME
AS
BEGIN
    DELETE FROM PricingQuantityBreak WHERE PricingEffectiveDateID IN (SELECT ID FROM PricingEffectiveDate
        WHERE PricingHeaderID = @PricingHeaderID AND EffectiveDate >= @EffectiveDate AND EndDate <= @EndDate)
    DELETE FROM PricingEffectiveDate
    WHERE PricingHeaderID = @PricingHeaderID AND EffectiveDate >= @EffectiveDate AND EndDate <= @EndDate
END
GO

-- Keeps the name of the method in which a critical error happened.
CREATE PROCEDURE LogCriticalError @MethodName NVARCHAR(200)
AS
BEGIN
    INSERT INTO CriticalErrorLog (MethodName, ErrorDate) VALUES (@MethodName, GETDATE())
END
GO
