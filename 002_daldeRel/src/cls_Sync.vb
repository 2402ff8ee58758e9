''' <summary>
''' Describes how classes and their members map onto database tables and fields for syncing, and
''' carries the request, result and error data used around a sync. Two nested attribute classes hold
''' this metadata: Table for a type or member, and Field for a member. The class raises
''' property-change notifications through a public helper that callers invoke with a property name.
''' Its own GUID is marked as the sync key, while VersionNo is kept out of the sync.
''' </summary>
<Serializable()>
Public Class cls_Sync
    Implements System.ComponentModel.INotifyPropertyChanged
#Region "Attributes"
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class Table
        Inherits Attribute
        Public Name As String
        Public SyncType As String
        Public IsSync As Boolean
        Public ClassLevelDependants As String
        ''' <summary>
        ''' Only Name is set by the constructor; SyncType, IsSync and ClassLevelDependants stay
        ''' Nothing or False unless given as named arguments on the attribute.
        ''' </summary>
        Public Sub New(tablename As String)
            Name = tablename
        End Sub
    End Class
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Delegate)>
    Public Class Field
        Inherits Attribute
        Public Sync As Boolean = False
        Public SyncKey As Boolean = False
        Public LastSync As Boolean = False
        Public GUIDLookup As Boolean = False
        Public GUIDLookupTable As String = ""
        Public DependantClass As String = ""
        Public DBFieldName As String = ""
        Public DBFieldDataType As String = ""
        Public LookUpFieldName As String = ""
        Public LookupTableName As String = ""
        Public LookupTableFieldName As String = ""
        Public LookupReferenceTableFieldName As String = ""
        Public FilterName As String = ""
        ''' <summary>
        ''' Unlike its neighbours, it has no initializer, but a Boolean field still defaults to
        ''' False.
        ''' </summary>
        Public UseParentFilter As Boolean
        Public FilterIncludeUnlinked As Boolean = False
        Public IgnoreValidation As Boolean = False
    End Class
#End Region
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The caller must pass the property name itself; if no handler is attached, RaiseEvent does
    ''' nothing.
    ''' </summary>
    Public Sub PropertyChangedEventHandler(name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub
    <Field(Sync:=True, SyncKey:=True)> Public Property [GUID] As System.Guid
    <Field(Sync:=False)> Public Property [VersionNo] As Long
#Region "Requests"
    Public Class SyncRequestHeader
        Public Name As String
        Public Value As String
    End Class
#End Region
#Region "Results"
    Public Class SyncResultWrapper
        Public Data As SyncResult
    End Class
    Public Class SyncResult
        Public GUID As Guid
        Public IsSuccessful As Boolean
        Public Message As String
        Public SQL As String
        Public Data As DataSet
        ''' <summary>
        ''' Created with each SyncResult, so it starts empty rather than Nothing, unlike Data and
        ''' Message.
        ''' </summary>
        Public SyncResultGUIDs As New List(Of Guid)
        Public LastSyncGUID As Guid
    End Class
#End Region
    Public Class ClassField
        Public Name As String
        Public FieldType As Type
        Public FieldAttributes As Field
        Public Property DependantClasses As List(Of DependantClass)
        Private _classFieldErrors As New List(Of ClassFieldError)
        Sub New()
            ' Assigns the auto-property's hidden backing field, so DependantClasses starts as an
            ' empty list instead of Nothing.
            _dependantClasses = New List(Of DependantClass)
        End Sub
        ReadOnly Property ClassFieldErrors As List(Of ClassFieldError)
            Get
                ' Hands out the internal list itself, so callers can change the errors directly as
                ' well as through AddError.
                Return _classFieldErrors
            End Get
        End Property
        Public Sub AddError(fieldError As ClassFieldError)
            _classFieldErrors.Add(fieldError)
        End Sub

    End Class
    Public Class ClassFieldError
        Public Property Message As String
        Public Property ErrorType As ErrorType
    End Class
    Public Enum ErrorType
        ''' <summary>
        ''' Numbering starts at 1, so an unassigned ErrorType holds 0 and matches neither member.
        ''' </summary>
        [Error] = 1
        Warning = 2
    End Enum
    Public Class DependantClass
        Public Property Name As String
    End Class
    Public Class SyncFilter
        Public Property FieldName As String
        Public Property Value As String
        ''' <summary>
        ''' Leaves FieldName and Value as Nothing.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(fieldName As String, value As String)
            Me.FieldName = fieldName
            Me.Value = value
        End Sub
    End Class
End Class
