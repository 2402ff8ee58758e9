' Builds the SQL text for the PriceLevel_ML table and saves it. The table holds a price level's
' Code and Description once per language. Update_PriceLevel_ML asks IsExist_PriceLevel_ML whether
' a row exists for the level's ID and the connection's current language. IsExist_PriceLevel_ML
' answers by running the SELECT builder with a WHERE condition. Update_PriceLevel_ML then takes
' the UPDATE or the INSERT builder and runs that statement as a transaction. Each method reports
' exceptions through the connection's Err_Handler and does not rethrow them.
Namespace Pricing
Public Class clsPriceLevel_ML

    ''' <summary>
    ''' Code and Description are quoted through Str2SQL, while the ID and the language ID are joined
    ''' in as bare numbers. For example, ID 7 with language 2 ends in ", 7, 2 )".
    ''' </summary>
    Friend Shared Function GetSQL_Insert_PriceLevel_ML(ByVal typPriceLevel As cls_PriceLevel, _
                                                      ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            With typPriceLevel
                sReturn = " INSERT INTO [PriceLevel_ML] "
                sReturn &= " ( "
                sReturn &= "  [Code] "
                sReturn &= ", [Description] "
                sReturn &= ", [PriceLevelID] "
                sReturn &= ", [LanguageID] "
                sReturn &= " ) "

                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturn &= ", " & typPriceLevel.ID
                ' The language comes from the connection, not from typPriceLevel, so the row is
                ' written under whichever language is current when the method is called.
                sReturn &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sReturn &= " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Unlike the insert builder, this rejects an empty Code or Description. It reports the problem
    ''' through Err_Handler and returns "", so no statement is produced.
    ''' </summary>
    Friend Shared Function GetSQL_Update_PriceLevel_ML(ByVal typPriceLevel As cls_PriceLevel, _
                                                      ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            With typPriceLevel
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sReturn
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sReturn
                End If

                sReturn = " UPDATE [PriceLevel_ML] "
                sReturn &= " SET "
                sReturn &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturn &= " WHERE "
                sReturn &= " [PriceLevelID] "
                sReturn &= " = " & .ID
                ' Matching on both the price level and the current language limits the change to
                ' one translation and leaves the other languages' rows untouched.
                sReturn &= " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    Friend Shared Function GetSQL_Delete_PriceLevel_ML(ByVal typPriceLevel As cls_PriceLevel, _
                                                      ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            sReturn = " DELETE [PriceLevel_ML] "
            sReturn &= " WHERE "
            ' Only PriceLevelID is filtered, so the statement removes the text for every language
            ' of the level, not just the current one.
            sReturn &= " [PriceLevelID] = " & typPriceLevel.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' sCondition is appended word for word after the FROM clause. It must therefore carry its own
    ''' leading space and keyword, such as " WHERE ...". With the default "", every row of the table
    ''' is selected.
    ''' </summary>
    Friend Shared Function GetSQL_PriceLevel_ML(ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sReturn As String = ""

        Try
            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [Code] "
            sReturn &= ", [Description] "
            sReturn &= ", [PriceLevelID] "
            sReturn &= ", [LanguageID] "
            sReturn &= " FROM [PriceLevel_ML] "

            sReturn &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    Friend Shared Function Update_PriceLevel_ML(ByVal typPriceLevel As cls_PriceLevel, _
                                               ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim bCountry_ML_Exists As Boolean

            ' This choice between UPDATE and INSERT depends on the current language. A lookup that
            ' fails with an error also returns False, so in that case the insert path is taken.
            bCountry_ML_Exists = IsExist_PriceLevel_ML(typPriceLevel.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection)

            If bCountry_ML_Exists Then
                sSQL = GetSQL_Update_PriceLevel_ML(typPriceLevel, typConnection)
            Else
                sSQL = GetSQL_Insert_PriceLevel_ML(typPriceLevel, typConnection)
            End If

            ' The method returns True only when ExecTransaction reports success. Otherwise the
            ' connector's last error is passed to Err_Handler and the method returns False.
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' An Empty_Error result is reported through Err_Handler and yields False, the same value as
    ''' Empty_Yes, an ID with no row for the language.
    ''' </summary>
    Friend Shared Function IsExist_PriceLevel_ML(ByVal lPriceLevelID As Long, _
                                                ByVal iLanguageID As Integer, _
                                                ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String = ""
        Dim sCondition As String = ""

        Try
            Dim dtsResult As DataSet

            ' Both IDs are joined in as numbers. For example, level 7 with language 2 gives "
            ' WHERE [PriceLevelID] = 7 AND [LanguageID] = 2".
            sCondition = " WHERE [PriceLevelID] = " & lPriceLevelID
            sCondition &= " AND [LanguageID] = " & iLanguageID

            sSQL = GetSQL_PriceLevel_ML(typConnection, sCondition)

            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only Empty_No, a result that holds rows, makes the method return True. Empty_Yes and
            ' Empty_Error both leave it False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case DBConnector.clsConnector.Enum_DatasetEmpty.Empty_Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    bReturn = False

                Case DBConnector.clsConnector.Enum_DatasetEmpty.Empty_Yes
                    bReturn = False

                Case DBConnector.clsConnector.Enum_DatasetEmpty.Empty_No
                    bReturn = True

            End Select
        Catch ex As Exception
            ' An exception thrown while building or running the query also leaves the result at
            ' its initial False, after it has been reported.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function
End Class
End Namespace
