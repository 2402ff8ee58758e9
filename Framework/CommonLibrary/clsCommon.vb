Namespace CommonLibrary
    ''' <summary>Local files of the program: the temporary folder and the dividers of its flat files.</summary>
    Public Class clsCommon
        ''' <summary>Divides the fields of a line of a flat file (one character).</summary>
        Public Shared ReadOnly Property EncHeaderHeaderDivider As String = ChrW(31)
        ''' <summary>Ends the line of a flat file (one character).</summary>
        Public Shared ReadOnly Property EncHeaderEndDivider As String = ChrW(30)

        ''' <summary>The program's folder for temporary files (without a trailing separator).</summary>
        Public Shared ReadOnly Property GetTempDirectory As String
            Get
                Return IO.Path.Combine(IO.Path.GetTempPath, "Pricing")
            End Get
        End Property

        ''' <summary>Creates a folder; with bCreateParents also the missing folders above it.</summary>
        Public Shared Sub CreateDirectory(ByVal sPath As String, ByVal bCreateParents As Boolean)
            If IO.Directory.Exists(sPath) Then Return
            Dim sParent As String = IO.Path.GetDirectoryName(sPath)
            If Not bCreateParents AndAlso sParent IsNot Nothing AndAlso Not IO.Directory.Exists(sParent) Then Throw New IO.DirectoryNotFoundException(sParent)
            IO.Directory.CreateDirectory(sPath)
        End Sub
    End Class
End Namespace
