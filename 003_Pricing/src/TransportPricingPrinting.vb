' Keeps the connection it is given and offers two Overridable PrintPriceList overloads, one taking
' a customer, an effective date and a commodity flag; here both simply return True, and a subclass
' may override them.
Namespace Pricing
Public Class TransportPricingPrinting
    Private _typConnection As DBStructure.clsConnectionVars
    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        Try
            _typConnection = typConnection

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overridable Function PrintPriceList(ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByVal bInclCommodityRates As Boolean) As Boolean
        Return True
    End Function

    Public Overridable Function PrintPriceList() As Boolean
        Return True
    End Function

End Class
End Namespace
