' Copies and deletes one customer's pricing by handing each call to a clsCopyPricingGeneric
' created for the Debtor table type. The wrapper keeps that copier for its whole lifetime and
' disposes of it in Dispose, so instances should be disposed after use. Exceptions are reported
' through the connection's error handler and become a False result.
Imports DBStructure
Namespace Pricing

Public Class clsCopyCustomerPricing
    Implements IDisposable

    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Created once in the constructor and shared by all calls. If construction failed it stays
    ''' Nothing, and each call then reports an error and returns False.
    ''' </summary>
    Private _typCopyClass As clsCopyPricingGeneric
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            _typCopyClass = New clsCopyPricingGeneric(enumPricingTableType.Debtor, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Passes every argument through unchanged; the generic copier decides how the dates, the
    ''' active-only option and the most-recent-only option are applied.
    ''' </summary>
    Public Function CopyPricingToCustomer(ByVal lPricingCode As Int64,
                                          ByVal lFromCustomerID As Int64,
                                          ByVal lToCustomerID As Int64,
                                          ByVal dtUsingEffectiveDate As Date,
                                          ByVal bCopyActiveOnly As Boolean,
                                          ByVal dteNewEffectiveDate As Nullable(Of DateTime),
                                          ByVal dteNewEndDate As Nullable(Of DateTime),
                                          ByVal dteNewReviewDate As Nullable(Of DateTime),
                                          ByVal sNotes As String,
                                          ByVal bCopyMostRecentEffDateOnly As Boolean) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            bReturnValue = _typCopyClass.CopyPricing(lPricingCode, lFromCustomerID, lToCustomerID, dtUsingEffectiveDate, bCopyActiveOnly, dteNewEffectiveDate, dteNewEndDate, dteNewReviewDate, sNotes, bCopyMostRecentEffDateOnly)
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Arguments arrive customer first but are passed to DeletePricing code first. This overload
    ''' passes Nothing as the effective date; the two trailing False flags are the same in both
    ''' overloads.
    ''' </summary>
    Public Function DeletePricingForCustomer(ByVal lCustomerID As Int64,
                                             ByVal lPricingCode As Int64) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            bReturnValue = _typCopyClass.DeletePricing(lPricingCode, lCustomerID, Nothing, False, False)
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Same as the overload above, but it forwards the caller's effective date, which may itself be
    ''' null.
    ''' </summary>
    Public Function DeletePricingForCustomer(ByVal lCustomerID As Int64,
                                             ByVal lPricingCode As Int64,
                                             ByVal dtEffectiveDate As Nullable(Of DateTime)) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            bReturnValue = _typCopyClass.DeletePricing(lPricingCode, lCustomerID, dtEffectiveDate, False, False)
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue
    End Function


    ''' <summary>
    ''' Disposes the shared copier only on an explicit Dispose and only once; later calls skip it
    ''' because disposedValue is already set.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _typCopyClass.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
