''' <summary>
''' Defines the contract a system library implements for its clients: menu, version, server and
''' licence queries, file, image and video transfer, document storage, and general-ledger period
''' closing with journal and calendar sync. Data crosses it in serializable carrier classes.
''' cls_FileStructure holds file bytes with a name and directory. cls_DocumentStorage holds a stored
''' document's record. cls_IsOkToClosePeriod_Result pairs an EnumIsOkToClosePeriod value with a
''' child code and reason.
''' </summary>
Public Enum EnumIsOkToClosePeriod
	ErrorOccured = 0
	Yes = 1
	''' <summary>
	''' These members have no explicit values, so they follow on from Yes = 1: No_ChildHasPeriodOpen
	''' is 2 and No_ThereIsJournalToBeSync is 3, and inserting a member above them shifts those
	''' numbers.
	''' </summary>
	No_ChildHasPeriodOpen
	No_ThereIsJournalToBeSync
End Enum

<Serializable()> _
Public Class cls_DocumentStorage
    Implements ICloneable

    Public ID As Long
    Public Description As String = ""
    Public Filename As String = ""
    Public Filename_System As String = ""
    Public Notes As String = ""
    Public CategoryID As Long
    Public ReferenceTypeID As Long
    Public ReferenceID As Long
    Public VersionNo As String = ""
    ''' <summary>
    ''' New records start active (1) unless the caller changes it.
    ''' </summary>
    Public Active As Integer = 1
    Public LastUpdated As Date
    Public UserID As Long
    Public _FileContent() As Byte
    Public _FileContent_Changed As Boolean = False
    Public _CategoryCode As String = ""
    Public _CategoryDesc As String = ""
    Public _Username As String = ""
    Public _ActiveDesc As String = ""
    Public _IsDeleted As Boolean = False
    
''' <summary>
''' MemberwiseClone makes a shallow copy, so the clone and the original share the same _FileContent
''' array; assign a new array rather than editing its bytes if the two copies must differ.
''' </summary>
Public Function Clone() As Object Implements System.ICloneable.Clone
    Return Me.MemberwiseClone()
End Function
End Class
Public Interface SystemLibraryInterface
    Function GetMenu() As String
    Function GetVersion() As String
    Function GetServerTime() As String
    Function GetErrorMessage() As String
    Function GetDBServerInfo() As String
    Function GetDBServerInfo(ByVal sDatabaseCode As String) As String
    Function GetDataset_GridInfo(ByVal sGridName As String, ByVal hstCondition As Hashtable, ByVal sWhere As String, ByVal iTopRow As Integer, ByVal lCurrentLanguageID As Long) As DataSet
    Function GetErrorException() As Exception

    ''' <summary>
    ''' iDays is passed ByRef, so an implementation can hand a day count back to the caller
    ''' alongside the returned text.
    ''' </summary>
    Function GetLicenceExpiryWarning(ByRef iDays As Integer) As String
    Function GetTotalLicense() As Long
    Function GetLicenseActivationKey() As String
    Function UpdateLicenseKey(ByVal sLicenseKey As String) As Boolean
    Function GetLicenseKey() As String
    Function GetLicenseExpiryDate() As Date
    Function LicenseFormatValidation(ByVal sLicenseKey As String) As Boolean

    'Image Function
    Function SaveImage(ByVal typFile As cls_FileStructure) As Boolean
    Function GetImage(ByVal sImageName As String) As cls_FileStructure


    Function SaveVideo(ByVal typFile As cls_FileStructure) As Boolean
    Function GetVideo(ByVal sImageName As String) As cls_FileStructure

    Function SaveFile(ByVal typFile As cls_FileStructure) As Boolean
    Function GetFile(ByVal sFullPathFileName As String) As cls_FileStructure
    Function DeleteFile(ByVal sFullPathFileName As String) As Boolean

    Function GetApplicationPath() As String
    Function DirectoryListing(ByVal sFullPath As String) As IO.DirectoryInfo

    Function SaveDocumentStorage(ByVal typDocStorage As SystemPublicInterface.cls_DocumentStorage, ByVal sDatabaseCode As String) As Boolean

    Function RemoveDocumentStorage(ByVal lDocumentStorageID As Long, ByVal lUserID As Long, ByVal sDatabaseCode As String) As Boolean

    Function GetDocumentStorage(ByVal lDocumentStorageID As Long, ByVal lUserID As Long, ByVal sDatabaseCode As String) As cls_FileStructure

    Function IsOkClosePeriod(ByVal sDatabaseCode As String, ByVal sGLPeriod As String) As SystemPublicInterface.cls_IsOkToClosePeriod_Result
    Function SyncJournal(ByVal sDatabaseCode As String, Optional ByVal sGLPeriod As String = "") As Boolean
    Function SyncGLCalendar(ByVal sDatabaseCode As String) As Boolean

End Interface

<Serializable()> _
Public Class cls_IsOkToClosePeriod_Result
    ''' <summary>
    ''' Left unset, Result holds the enum's zero value, ErrorOccured.
    ''' </summary>
    Public Result As SystemPublicInterface.EnumIsOkToClosePeriod
    Public ChildCode As String = ""
    Public Reason As String = ""
End Class

<Serializable()> _
Public Class cls_FileStructure
    Public FileContent() As Byte
    Public Filename As String = ""
    Public DirectoryFullPath As String = ""
End Class
