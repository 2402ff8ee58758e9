Namespace Pricing
Public Class StockOrder
    Implements IStockOrderPricingInterface, IDisposable

    Private _typConnection As DBStructure.clsConnectionVars

    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        _typConnection = typConnection

    End Sub

    ''' <summary>
    ''' Uses the same pricing engine as customer orders but with a stock order, built new for each
    ''' call. Returns False on an engine False or an exception, which is reported through the
    ''' handler.
    ''' </summary>
    Public Function Calculate(ByRef typStockOrder As DBStructure.cls_StockOrder) As Boolean Implements IStockOrderPricingInterface.Calculate
        Dim bRet = False
        Try
            bRet = New clsWarehouseMainPricing(_typConnection).Calculate(typStockOrder)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRet
    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' No resources are held, so disposing only sets the flag. Repeat calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Private disposedValue As Boolean ' To detect redundant calls

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
