Namespace CommonLibrary
    ''' <summary>
    ''' Shared helpers for numbers, dates and grids (gcmlFunction).
    ''' </summary>
    Public Class CommonFunctions
    End Class
End Namespace
