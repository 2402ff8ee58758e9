' Loads, saves and checks promotion price records held in the PromotionPrice table, sending every
' database call through the connector and handler carried on clsConnectionVars. Reads go through
' GetPromotionPrice, which builds a SELECT with GetSQL_PromotionPrice, runs it, and maps the first
' row with Populate_PromotionPrice. InsertPromotionPrice and UpdatePromotionPrice open a
' transaction and run the header SQL. They then pass the same object to four child save routines
' in a fixed order and commit only when every step reports success, rolling back otherwise.
' DoesRecordExist and DoesPromotionCodeExist test for clashing records before a save, and
' GetDetails answers lookups through the AdvancedTextBox iGetDetails interface. Failures are
' reported to chlHandler.Err_Handler, and the methods then return a default value instead of
' throwing.
Imports DBConnector
Imports System.Reflection
Imports CentralHandlerLibrary.ICS_Enums
Imports CentralHandlerLibrary
Imports DBStructure

Namespace Pricing
''' <summary>
''' Every member except GetDetails is Shared and takes its connection state as a parameter. An
''' instance is needed only as the iGetDetails provider, and GetDetails reaches the database through
''' the Handler's DatabaseObject rather than through a clsConnectionVars.
''' </summary>
Public Class clsPromotionPrice
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Maps one row of the first table in the DataSet to a cls_PromotionPrice. When the set has no
    ''' rows, the check errors, or the row lookup throws, the caller gets the freshly constructed
    ''' object instead. Callers such as DoesPromotionCodeExist read an ID above zero as meaning a
    ''' record was found.
    ''' </summary>
    Public Shared Function Populate_PromotionPrice(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PromotionPrice

        Dim typReturn As New cls_PromotionPrice

        Try

            ' DatasetIsEmpty is three-valued. On Error the connector's last exception is reported,
            ' True (no rows) falls through to the blank return, and only False reads a row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' lRow is narrowed with CInt, so a value beyond Int32 range, or an index past
                    ' the last row, throws here and ends in the Catch with the blank object
                    ' returned.
                    Return Populate_PromotionPrice(dtsDataset.Tables(0).Rows(CInt(lRow)), typConnection)

            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Copies each column into the matching property by name. Only the four date columns are
    ''' checked for DBNull. A null in any other column makes its conversion throw, the error is
    ''' reported, and the object is returned holding whatever fields were assigned before that
    ''' column.
    ''' </summary>
    Public Shared Function Populate_PromotionPrice(rowPromoPrice As DataRow, ByVal typConnection As clsConnectionVars) As cls_PromotionPrice
        Dim typReturn As New cls_PromotionPrice

        Try
            With rowPromoPrice
                typReturn.ID = CLng(.Item("ID"))
                typReturn.Code = .Item("Code").ToString

                ' A null date is skipped rather than converted, so the property keeps the value
                ' the new object was constructed with.
                If IsDBNull(.Item("EffectiveDate")) = False Then
                    typReturn.EffectiveDate = CDate(.Item("EffectiveDate"))
                End If

                If IsDBNull(.Item("EndDate")) = False Then
                    typReturn.EndDate = CDate(.Item("EndDate"))
                End If

                typReturn.Description = .Item("Description").ToString
                typReturn.EnteredByID = CLng(.Item("EnteredByID"))

                If IsDBNull(.Item("EnteredDate")) = False Then
                    typReturn.EnteredDate = CDate(.Item("EnteredDate"))
                End If

                If IsDBNull(.Item("LastUpdated")) = False Then
                    typReturn.LastUpdated = CDate(.Item("LastUpdated"))
                End If

                typReturn.LastUpdatedByID = CLng(.Item("LastUpdatedByID"))
                ' Active and PriceType are read as integers first and then cast to their enums.
                ' The flag columns further down are cast straight from the column value to
                ' YesNoType.
                typReturn.Active = CType(CInt(.Item("Active")), YesNoType)
                typReturn.CustomerGroupID = CLng(.Item("CustomerGroupID"))
                typReturn.CustomerID = CLng(.Item("CustomerID"))
                typReturn.CreditorID = CLng(.Item("CreditorID"))
                typReturn.CreditorGroupID = CLng(.Item("CreditorGroupID"))
                typReturn.PriceType = CType(CInt(.Item("PriceType")), ePromotionPriceType)
                typReturn.ProductID = CLng(.Item("ProductID"))
                typReturn.ProductGroupID = CLng(.Item("ProductGroupID"))
                typReturn.ProductStyleID = CLng(.Item("ProductStyleID"))
                typReturn.Qty = CDbl(.Item("Qty"))
                typReturn.UOMID = CLng(.Item("UOMID"))
                ' LimitRepeatFlag stays a plain Integer rather than a YesNoType, and the insert
                ' and update SQL write it back as that number.
                typReturn.LimitRepeatFlag = CInt(.Item("LimitRepeatFlag"))
                typReturn.MaxRepeats = CInt(.Item("MaxRepeats"))
                typReturn.WarehouseID = CLng(.Item("WarehouseID"))
                typReturn.PromotionTypeID = CLng(.Item("PromotionTypeID"))
                typReturn.FreeQty = CDbl((.Item("FreeQty")))
                typReturn.Discount = CDbl((.Item("Discount")))
                typReturn.IsPercentageDiscount = CType(.Item("IsPercentageDiscount"), YesNoType)
                typReturn.SupplyAltProdGroupID = CLng((.Item("SupplyAltProdGroupID")))
                typReturn.SupplyAltProductID = CLng((.Item("SupplyAltProductID")))
                typReturn.SupplyAltProductStyleID = CLng((.Item("SupplyAltProductStyleID")))
                typReturn.SupplyAltUOMID = CLng(.Item("SupplyAltUOMID"))
                typReturn.SupplyAltPrice = CDbl(.Item("SupplyAltPrice"))
                typReturn.SupplyAltDiscount = CDbl(.Item("SupplyAltDiscount"))
                typReturn.SupplyAltDiscountPercFlag = CType(.Item("SupplyAltDiscountPercFlag"), YesNoType)
                typReturn.SupplyAltQty = CDbl(.Item("SupplyAltQty"))
                typReturn.SupplierInitiatedFlag = CType(.Item("SupplierInitiatedFlag"), YesNoType)
                typReturn.SupplierID = CLng(.Item("SupplierID"))
                typReturn.SupplierCreditClaimID = CLng(.Item("SupplierCreditClaimID"))
                typReturn.MultipleProductsFlag = CType(.Item("MultipleProductsFlag"), YesNoType)
                typReturn.MultipleCustomersFlag = CType(.Item("MultipleCustomersFlag"), YesNoType)
                typReturn.MultipleAltProductsFlag = CType(.Item("MultipleAltProductsFlag"), YesNoType)
                typReturn.AllProductsFlag = CType(.Item("AllProductsFlag"), YesNoType)

            End With
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Saves an edited promotion and its child lists as one transaction. Returns True only when the
    ''' header update, all four child saves and the commit each return True.
    ''' </summary>
    Public Shared Function UpdatePromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            ' The connector's transaction is opened before any SQL runs. Each following step runs
            ' only if bReturn is still True, so the first failure skips the rest and falls through
            ' to the rollback.
            bReturn = typConnection.dbcConnector.BeginTransaction

            If bReturn = True Then

                sSQL = clsPromotionPrice.GetSQL_Update_PromotionPrice(typPromotionPrice, typConnection)
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If bReturn = True Then
                ' The child lists are saved in a fixed order: customer exclusions, products,
                ' customers, then alternative products. Each routine receives the whole promotion
                ' object and the same typConnection.
                bReturn = clsPromotionPriceCustExclusion.SavePromotionPriceCustExclusions(typPromotionPrice, typConnection)
            End If

            If bReturn = True Then
                bReturn = clsPromotionPriceProduct.SavePromotionProducts(typPromotionPrice, typConnection)
            End If

            If bReturn = True Then
                bReturn = clsPromotionPriceCustomer.SavePromotionPriceCustomers(typPromotionPrice, typConnection)
            End If

            If bReturn = True Then
                bReturn = clsPromotionPriceAltProduct.SavePromotionPriceAltProducts(typPromotionPrice, typConnection)
            End If

            If bReturn = True Then
                ' A failed commit also leaves bReturn False, so it too triggers the rollback and
                ' error report below.
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            ' The reported exception is whatever the connector last recorded. When the failing
            ' step was a child save, that may describe a different call than the one that returned
            ' False.
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bReturn

        Catch exError As Exception

            ' An exception from any step also rolls back the open transaction before it is
            ' reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Same transaction sequence as UpdatePromotionPrice, except that it starts with an INSERT. It
    ''' also stores the new database identity on the passed object before any child rows are saved.
    ''' </summary>
    Public Shared Function InsertPromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            bReturn = typConnection.dbcConnector.BeginTransaction

            If bReturn = True Then

                sSQL = clsPromotionPrice.GetSQL_Insert_PromotionPrice(typPromotionPrice, typConnection)
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If bReturn = True Then
                ' Identity is read straight after the INSERT so that it refers to this row. The
                ' child saves need the new ID to link their rows to the header. The ID written
                ' here is not reset if a later step rolls the transaction back.
                typPromotionPrice.ID = typConnection.dbcConnector.Identity
            End If

            If bReturn = True Then
                bReturn = clsPromotionPriceCustExclusion.SavePromotionPriceCustExclusions(typPromotionPrice, typConnection)
            End If

            If bReturn = True Then
                bReturn = clsPromotionPriceProduct.SavePromotionProducts(typPromotionPrice, typConnection)
            End If

            If bReturn = True Then
                bReturn = clsPromotionPriceCustomer.SavePromotionPriceCustomers(typPromotionPrice, typConnection)
            End If

            If bReturn = True Then
                bReturn = clsPromotionPriceAltProduct.SavePromotionPriceAltProducts(typPromotionPrice, typConnection)
            End If

            If bReturn = True Then
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bReturn

        Catch exError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Builds a positional INSERT, so the column list and the VALUES list must stay in the same
    ''' order and length when a field is added. ID is left out because the database assigns it, and
    ''' InsertPromotionPrice reads it back afterwards.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try

            With typPromotionPrice

                sReturn = " INSERT INTO [PromotionPrice] "
                sReturn += " ( "
                sReturn += "  [Code] "
                sReturn += ", [EffectiveDate] "
                sReturn += ", [EndDate] "
                sReturn += ", [Description] "
                sReturn += ", [EnteredByID] "
                sReturn += ", [EnteredDate] "
                sReturn += ", [LastUpdated] "
                sReturn += ", [LastUpdatedByID] "
                sReturn += ", [Active] "
                sReturn += ", [CustomerGroupID] "
                sReturn += ", [CustomerID] "
                sReturn += ", [CreditorID] "
                sReturn += ", [CreditorGroupID] "
                sReturn += ", [PriceType] "
                sReturn += ", [ProductID] "
                sReturn += ", [ProductGroupID] "
                sReturn += ", [ProductStyleID] "
                sReturn += ", [Qty] "
                sReturn += ", [UOMID] "
                sReturn += ", [LimitRepeatFlag] "
                sReturn += ", [MaxRepeats] "
                sReturn += ", [WarehouseID] "
                sReturn += ", [PromotionTypeID] "
                sReturn += ", [FreeQty] "
                sReturn += ", [Discount] "
                sReturn += ", [IsPercentageDiscount] "
                sReturn += ", [SupplyAltProdGroupID] "
                sReturn += ", [SupplyAltProductID] "
                sReturn += ", [SupplyAltProductStyleID] "
                sReturn += ", [SupplyAltUOMID] "
                sReturn += ", [SupplyAltPrice] "
                sReturn += ", [SupplyAltDiscount] "
                sReturn += ", [SupplyAltDiscountPercFlag] "
                sReturn += ", [SupplyAltQty] "
                sReturn += ", [SupplierInitiatedFlag] "
                sReturn += ", [SupplierID] "
                sReturn += ", [SupplierCreditClaimID] "
                sReturn += ", [MultipleProductsFlag] "
                sReturn += ", [MultipleCustomersFlag] "
                sReturn += ", [MultipleAltProductsFlag] "
                sReturn += ", [AllProductsFlag] "
                sReturn += " ) "
                sReturn += " VALUES "
                sReturn += " ( "
                ' Text and dates are formatted as SQL literals through the connector's Str2SQL and
                ' Date2SQL. Numeric and enum properties are concatenated directly into the
                ' statement.
                sReturn += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn += ", " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
                sReturn += ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sReturn += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' Both audit user columns take the handler's current UserID, and both audit
                ' timestamps use the server's getdate(). The object's own EnteredByID,
                ' EnteredDate, LastUpdated and LastUpdatedByID values are ignored.
                sReturn += ", " & typConnection.chlHandler.UserID
                sReturn += ", getdate() "
                sReturn += ", getdate() "
                sReturn += ", " & typConnection.chlHandler.UserID
                sReturn += ", " & CInt(.Active)
                sReturn += ", " & .CustomerGroupID
                sReturn += ", " & .CustomerID
                sReturn += ", " & .CreditorID
                sReturn += ", " & .CreditorGroupID
                sReturn += ", " & .PriceType
                sReturn += ", " & .ProductID
                sReturn += ", " & .ProductGroupID
                sReturn += ", " & .ProductStyleID
                ' Doubles are formatted with InvariantCulture so the decimal separator is always a
                ' point. For example, a Qty of 2.5 is written as 2.5, whereas on a machine using a
                ' comma separator the default ToString would give 2,5, which SQL would read as two
                ' separate values.
                sReturn += ", " & .Qty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", " & .UOMID
                sReturn += ", " & .LimitRepeatFlag
                sReturn += ", " & .MaxRepeats
                sReturn += ", " & .WarehouseID
                sReturn += ", " & .PromotionTypeID
                sReturn += ", " & .FreeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", " & .Discount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", " & .IsPercentageDiscount
                sReturn += ", " & .SupplyAltProdGroupID
                sReturn += ", " & .SupplyAltProductID
                sReturn += ", " & .SupplyAltProductStyleID
                sReturn += ", " & .SupplyAltUOMID
                sReturn += ", " & .SupplyAltPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", " & .SupplyAltDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", " & .SupplyAltDiscountPercFlag
                sReturn += ", " & .SupplyAltQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", " & .SupplierInitiatedFlag
                sReturn += ", " & .SupplierID
                sReturn += ", " & .SupplierCreditClaimID
                sReturn += ", " & .MultipleProductsFlag
                sReturn += ", " & .MultipleCustomersFlag
                sReturn += ", " & .MultipleAltProductsFlag
                sReturn += ", " & .AllProductsFlag
                sReturn += " ) "

            End With

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every editable column of the row matching the object's ID.
    ''' EnteredByID and EnteredDate are not in the SET list, so the original creation audit values
    ''' survive, while LastUpdated and LastUpdatedByID are refreshed from getdate() and the
    ''' handler's UserID.
    ''' </summary>
    Public Shared Function GetSQL_Update_PromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try

            With typPromotionPrice

                sReturn = " UPDATE [PromotionPrice] "
                sReturn += " SET "
                sReturn += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn += ", [EffectiveDate] = " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
                sReturn += ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sReturn += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturn += ", [LastUpdated] = getdate() "
                sReturn += ", [LastUpdatedByID] = " & typConnection.chlHandler.UserID
                sReturn += ", [Active] = " & CInt(.Active)
                sReturn += ", [CustomerGroupID] = " & .CustomerGroupID
                sReturn += ", [CustomerID] = " & .CustomerID
                sReturn += ", [CreditorID] = " & .CreditorID
                sReturn += ", [CreditorGroupID] = " & .CreditorGroupID
                sReturn += ", [PriceType] = " & .PriceType
                sReturn += ", [ProductID] = " & .ProductID
                sReturn += ", [ProductGroupID] = " & .ProductGroupID
                sReturn += ", [ProductStyleID] = " & .ProductStyleID
                sReturn += ", [Qty] = " & .Qty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", [UOMID] = " & .UOMID
                sReturn += ", [LimitRepeatFlag] = " & .LimitRepeatFlag
                sReturn += ", [MaxRepeats] = " & .MaxRepeats
                sReturn += ", [WarehouseID] = " & .WarehouseID
                sReturn += ", [PromotionTypeID] = " & .PromotionTypeID
                sReturn += ", [FreeQty] = " & .FreeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", [Discount] = " & .Discount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", [IsPercentageDiscount] = " & .IsPercentageDiscount
                sReturn += ", [SupplyAltProdGroupID] = " & .SupplyAltProdGroupID
                sReturn += ", [SupplyAltProductID] = " & .SupplyAltProductID
                sReturn += ", [SupplyAltProductStyleID] = " & .SupplyAltProductStyleID
                sReturn += ", [SupplyAltUOMID] = " & .SupplyAltUOMID
                sReturn += ", [SupplyAltPrice] = " & .SupplyAltPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", [SupplyAltDiscount] = " & .SupplyAltDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", [SupplyAltDiscountPercFlag] = " & .SupplyAltDiscountPercFlag
                sReturn += ", [SupplyAltQty] = " & .SupplyAltQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturn += ", [SupplierInitiatedFlag] = " & .SupplierInitiatedFlag
                sReturn += ", [SupplierID] = " & .SupplierID
                sReturn += ", [SupplierCreditClaimID] = " & .SupplierCreditClaimID
                sReturn += ", [MultipleProductsFlag] = " & .MultipleProductsFlag
                sReturn += ", [MultipleCustomersFlag] = " & .MultipleCustomersFlag
                sReturn += ", [MultipleAltProductsFlag] = " & .MultipleAltProductsFlag
                sReturn += ", [AllProductsFlag] = " & .AllProductsFlag
                ' The row is matched only by ID. If the ID matches no row, the statement changes
                ' nothing, and whether ExecSQL then reports success is up to the connector.
                sReturn += " WHERE "
                sReturn += " [ID] "
                sReturn += " = "
                sReturn += CStr(.ID)

            End With

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the header row and does not run it. Nothing here removes the
    ''' exclusion, product, customer or alternative-product rows that the save routines write.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try

            sReturn = " DELETE [PromotionPrice] "
            sReturn += " WHERE "
            sReturn += " [ID] = " & typPromotionPrice.ID

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Returns a SELECT of promotion rows. It can optionally filter out promotions that carry an
    ''' exclusion row for a given customer group, alternative group, customer or delivery run.
    ''' sCondition is inserted as-is inside the inner query, so it must be empty or begin with
    ''' WHERE.
    ''' </summary>
    Public Shared Function GetSQL_PromotionPrice(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal lCustomerGroupID As Long = 0, Optional ByVal lCustomerAltGroupID As Long = 0, Optional ByVal lCustomerID As Long = 0, Optional ByVal lProductID As Long = 0, Optional ByVal lProductGroupID As Long = 0, Optional ByVal lDeliveryRunID As Long = 0) As String
        Dim sReturn As String = ""

        Try

            ' Comparing a Long to Nothing is the same as comparing it to 0. A zero customer group
            ' or delivery run therefore becomes -1, and the joins below then compare against -1
            ' instead of 0. lCustomerID is not remapped this way, so when the block runs for a
            ' group or run alone, the customer join compares against 0.
            If lCustomerGroupID = Nothing Then
                lCustomerGroupID = -1
            End If
            If lDeliveryRunID = Nothing Then
                lDeliveryRunID = -1
            End If

            ' The base query is wrapped in a derived table aliased back to PromotionPrice.
            ' sCondition then filters the raw table, and the outer joins and WHERE can still refer
            ' to PromotionPrice.ID.
            sReturn = " SELECT * FROM ("
            sReturn += " SELECT "

            sReturn += "  PromotionPrice.[ID] "
            sReturn += ", PromotionPrice.[Code] "
            sReturn += ", PromotionPrice.[EffectiveDate] "
            sReturn += ", PromotionPrice.[EndDate] "
            sReturn += ", PromotionPrice.[Description] "
            sReturn += ", PromotionPrice.[EnteredByID] "
            sReturn += ", PromotionPrice.[EnteredDate] "
            sReturn += ", PromotionPrice.[LastUpdated] "
            sReturn += ", PromotionPrice.[LastUpdatedByID] "
            sReturn += ", PromotionPrice.[Active] "
            sReturn += ", PromotionPrice.[CustomerGroupID] "
            sReturn += ", PromotionPrice.[CustomerID] "
            sReturn += ", PromotionPrice.[CreditorID] "
            sReturn += ", PromotionPrice.[CreditorGroupID] "
            sReturn += ", PromotionPrice.[PriceType] "
            sReturn += ", PromotionPrice.[ProductID] "
            sReturn += ", PromotionPrice.[ProductGroupID] "
            sReturn += ", PromotionPrice.[ProductStyleID] "
            sReturn += ", PromotionPrice.[Qty] "
            sReturn += ", PromotionPrice.[UOMID] "
            sReturn += ", PromotionPrice.[LimitRepeatFlag] "
            sReturn += ", PromotionPrice.[MaxRepeats] "
            sReturn += ", PromotionPrice.[WarehouseID] "
            sReturn += ", PromotionPrice.[PromotionTypeID] "
            sReturn += ", PromotionPrice.[FreeQty] "
            sReturn += ", PromotionPrice.[Discount] "
            sReturn += ", PromotionPrice.[IsPercentageDiscount] "
            sReturn += ", PromotionPrice.[SupplyAltProdGroupID] "
            sReturn += ", PromotionPrice.[SupplyAltProductID] "
            sReturn += ", PromotionPrice.[SupplyAltProductStyleID] "
            sReturn += ", PromotionPrice.[SupplyAltUOMID] "
            sReturn += ", PromotionPrice.[SupplyAltPrice] "
            sReturn += ", PromotionPrice.[SupplyAltDiscount] "
            sReturn += ", PromotionPrice.[SupplyAltDiscountPercFlag] "
            sReturn += ", PromotionPrice.[SupplyAltQty] "
            sReturn += ", PromotionPrice.[SupplierInitiatedFlag] "
            sReturn += ", PromotionPrice.[SupplierID] "
            sReturn += ", PromotionPrice.[SupplierCreditClaimID] "
            sReturn += ", PromotionPrice.[MultipleProductsFlag] "
            sReturn += ", PromotionPrice.[MultipleCustomersFlag] "
            sReturn += ", PromotionPrice.[MultipleAltProductsFlag] "
            sReturn += ", PromotionPrice.[AllProductsFlag] "

            sReturn += " FROM [PromotionPrice] "
            sReturn += sCondition
            sReturn += ") AS PromotionPrice"

            ' Each exclusion is an anti-join: LEFT JOIN the exclusion rows for one key, then keep
            ' only rows where that join found nothing. For example, with customer group 5, a
            ' promotion that has an exclusion row with CustomerGroupID 5 gets a non-null
            ' CustGroupExclude.ID and is dropped. Because every kept row has all joins null, each
            ' promotion appears at most once. This block runs only when the group, customer or
            ' delivery run is above zero.
            If lCustomerGroupID > 0 Or lCustomerID > 0 Or lDeliveryRunID > 0 Then
                sReturn += " LEFT JOIN PromotionPriceCustExclusion AS CustGroupExclude ON CustGroupExclude.PromotionPriceID = PromotionPrice.ID "
                sReturn += " AND CustGroupExclude.CustomerGroupID = " & lCustomerGroupID


                ' The alternative-group join and its IS NULL test below are guarded by the same
                ' check, so the CustAltGroupExclude alias is referenced only when it has been
                ' joined.
                If lCustomerAltGroupID > 0 Then
                    sReturn += " LEFT JOIN PromotionPriceCustExclusion AS CustAltGroupExclude ON CustAltGroupExclude.PromotionPriceID = PromotionPrice.ID "
                    sReturn += " AND CustAltGroupExclude.CustomerGroupID = " & lCustomerAltGroupID
                End If

                sReturn += " LEFT JOIN PromotionPriceCustExclusion AS CustExclude ON CustExclude.PromotionPriceID = PromotionPrice.ID AND CustExclude.CustomerID = " & lCustomerID

                sReturn += " LEFT JOIN PromotionPriceCustExclusion AS DeliveryRunExclude ON DeliveryRunExclude.PromotionPriceID = PromotionPrice.ID AND DeliveryRunExclude.DeliveryRunID = " & lDeliveryRunID

                sReturn += " WHERE "
                sReturn += " CustGroupExclude.ID IS NULL "

                If lCustomerAltGroupID > 0 Then
                    sReturn += " AND "
                    sReturn += " CustAltGroupExclude.ID IS NULL "
                End If
                sReturn += " AND "
                sReturn += " DeliveryRunExclude.ID IS NULL "

                sReturn += " AND "

                sReturn += " CustExclude.ID IS NULL "

            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Looks up a promotion by ID. When no row matches, the blank object from
    ''' Populate_PromotionPrice comes back.
    ''' </summary>
    Public Shared Function GetPromotionPrice(ByVal lPromotionPriceID As Long, ByVal typConnection As clsConnectionVars) As cls_PromotionPrice

        Dim typReturn As New cls_PromotionPrice

        Try

            typReturn = GetPromotionPrice(" WHERE [ID] = " & lPromotionPriceID, typConnection)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' All the exclusion filters are passed as zero, so no exclusion joins are added, and only the
    ''' first returned row is mapped. sSearchClause must carry its own leading WHERE, because
    ''' GetSQL_PromotionPrice appends it unchanged.
    ''' </summary>
    Public Shared Function GetPromotionPrice(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PromotionPrice

        Dim typReturn As New cls_PromotionPrice

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_PromotionPrice(typConnection, sSearchClause, 0, 0, 0, 0, 0, Nothing)

            typReturn = Populate_PromotionPrice(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Returns True when another active promotion has the same price type, customer, creditor,
    ''' product, UOM, quantity and warehouse and a date range overlapping this one. The first such
    ''' row is placed in typClashingRecord.
    ''' </summary>
    Public Shared Function DoesRecordExist(ByVal typPromotionPrice As cls_PromotionPrice, ByRef typClashingRecord As cls_PromotionPrice, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSearchClause As String = ""
            Dim sSQL As String = ""

            typClashingRecord = New cls_PromotionPrice

            sSearchClause = "PriceType = " & typPromotionPrice.PriceType
            ' Only active rows are considered, so inactive promotions may overlap freely.
            sSearchClause += " AND Active = " & CInt(YesNoType.Yes)
            sSearchClause += " AND CustomerID = " & typPromotionPrice.CustomerID
            sSearchClause += " AND CustomerGroupID = " & typPromotionPrice.CustomerGroupID
            sSearchClause += " AND CreditorID = " & typPromotionPrice.CreditorID
            sSearchClause += " AND CreditorGroupID = " & typPromotionPrice.CreditorGroupID
            sSearchClause += " AND ProductID = " & typPromotionPrice.ProductID
            sSearchClause += " AND ProductGroupID = " & typPromotionPrice.ProductGroupID
            sSearchClause += " AND ProductStyleID = " & typPromotionPrice.ProductStyleID
            sSearchClause += " AND UOMID = " & typPromotionPrice.UOMID
            ' Qty is compared with exact equality, using the same invariant format as the insert
            ' and update so that the stored value and the literal line up.
            sSearchClause += " AND Qty = " & typPromotionPrice.Qty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSearchClause += " AND WarehouseID = " & typPromotionPrice.WarehouseID

            ' When editing an existing record, its own row is excluded. A new record with ID 0 is
            ' compared against every row.
            If typPromotionPrice.ID > 0 Then
                sSearchClause += " AND ID <> " & typPromotionPrice.ID
            End If

            ' Two ranges overlap when the stored start is not after the new end and the stored end
            ' is not before the new start. For example, a stored days 1–10 against a new days 5–20
            ' gives 1<=20 and 10>=5, so it clashes, while a new days 11–20 fails 10>=11 and does
            ' not. A stored row with a NULL date fails these comparisons and is never reported.
            sSearchClause += " AND EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(typPromotionPrice.EndDate)
            sSearchClause += " AND EndDate >= " & typConnection.dbcConnector.Date2SQL(typPromotionPrice.EffectiveDate)

            ' Each Nothing passed for a Long filter becomes 0, so no exclusion joins are added and
            ' every matching row is returned.
            sSQL = GetSQL_PromotionPrice(typConnection, "WHERE " & sSearchClause, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Both a failed emptiness check and an exception (the final Return True) are reported
            ' as a clash, so a failed check stops the caller from treating the record as unique.
            ' In those cases typClashingRecord stays blank.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False

                    ' Nothing passed for lRow becomes 0, so the first matching row is the one
                    ' reported as the clash.
                    typClashingRecord = Populate_PromotionPrice(dts, typConnection, Nothing)
                    Return True

            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns True when any other record already uses this code. lExceptID is the caller's own ID
    ''' to skip, and IDs compared against 0 are not skipped at all. Unlike DoesRecordExist, an
    ''' exception here returns False.
    ''' </summary>
    Public Shared Function DoesPromotionCodeExist(sCode As String, lExceptID As Long, typConnection As clsConnectionVars) As Boolean

        Try

            Dim typClashingRecord As New cls_PromotionPrice
            typClashingRecord = GetPromotionPrice(" WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lExceptID, typConnection)

            ' GetPromotionPrice returns a blank object when no row matches, so a positive ID is
            ' the sign that a matching record was found.
            If typClashingRecord.ID > 0 Then
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Resolves a lookup box entry to a single promotion. With an ID search it matches that ID.
    ''' With a Code or Description search it needs exactly one exact match, optionally limited to
    ''' the price type given in sSearch1. On success it overwrites all three ByRef values from the
    ''' stored row; otherwise it returns False and leaves them unchanged.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try

            Dim sSQL As String = ""

            sSQL += " SELECT "

            ' For text searches only two rows are fetched, which is enough to tell a unique match
            ' from an ambiguous one without reading every match.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL += " TOP 2 "
            End If

            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [Description] "
            sSQL += " FROM "
            sSQL += "   [PromotionPrice] "

            Dim dtsDetails As DataSet

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL += " WHERE [PromotionPrice].[ID] = " & lID
            Else
                sSQL += " WHERE "

                ' Code and description are matched with exact equality through Str2SQL quoting,
                ' not as partial matches.
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL += " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL += " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' sSearch1 is converted with CLng, so text that is not numeric throws. The Catch
                ' reports it, and the method returns False.
                If sSearch1 <> "" Then
                    sSQL += " AND PriceType = " & CLng(sSearch1)
                End If
            End If

            dtsDetails = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDetails)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False

                    ' A second row means the text matches more than one promotion, so the lookup
                    ' is treated as unresolved.
                    If dtsDetails.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' All three outputs are taken from the stored row. A search by code therefore
                    ' also fills in the matching description and ID.
                    sCode = dtsDetails.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsDetails.Tables(0).Rows(0).Item("Description").ToString
                    lID = CLng(dtsDetails.Tables(0).Rows(0).Item("ID"))
                    Return True

            End Select

        Catch exError As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function
End Class
End Namespace
