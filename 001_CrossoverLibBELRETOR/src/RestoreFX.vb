' Describes one file or directory to be restored from a source folder to a destination folder,
' where the source may be an entry inside a compressed container, and defines the result and
' status codes used when comparing such records. FileRecord takes name, size and date from a
' PersistedFileInfo and builds its source and destination paths from them. Its comparison methods
' return a result and also overwrite Status as a side effect. Names tagged "!~Delete" or "!~Del"
' are stripped of the tag when the record is built and become delete directives. Option Compare
' Text makes every string = and <> below case-insensitive, including the path checks.
Option Compare Text
'-------------------------------------------------------------------------------
#Region "FileRecord Class"
<Serializable()> _
Public Class FileRecord
    '  ____________________
    ' |  PRIVATE MEMBERS   |________________________________________
    '

    Private _fi As PersistedFileInfo
    Private _DestFolderPath As String
    Private _DestBasePath As String
    Private _Status As FileStatusType
    Private _IsDeleteDirective As Boolean
    Private _IsContained As Boolean
    Private _IsDirectory As Boolean
    Private _CompressedPath As String
    Private _ContainerFileName As String
    ''' <summary>
    ''' Kept as text even though it is read back as an Integer; the short constructor stores "-1"
    ''' here for records that are not inside a container.
    ''' </summary>
    Private _ContainerIndex As String 'we only store this for debugging purposes
    Private _ExtractEnabled As Boolean

    '___________________________________________________________________
    ' |  PUBLIC PROPERTIES   |______________________________________
    '   | READ-ONLY PROPERTIES   |___________________________
    '   |________________________|___________________________|
    '   | WRITABLE PROPERTIES    |___________________________
    '   |________________________|___________________________|

    Public ReadOnly Property IndexInContainer() As Integer
        Get
            ' CInt converts the stored text back, so a record built by the short constructor
            ' reports -1.
            Return CInt(_ContainerIndex)
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return _fi.Name
        End Get
    End Property

    Public ReadOnly Property FileLengthBytes() As Long
        Get
            Return _fi.Length
        End Get
    End Property

    Public ReadOnly Property FileDateUTC() As DateTime
        Get
            Return _fi.LastWriteTimeUTC
        End Get
    End Property

    Public ReadOnly Property SourceFullPath() As String
        Get
            If _IsContained Then
                ' For a contained entry the source is the container file itself, not the entry.
                ' The folder and name are joined with no separator added, so DirectoryName must
                ' already end with one.
                Return _fi.DirectoryName & Me._ContainerFileName
            Else
                Return _fi.FullName
            End If
        End Get
    End Property

	Public ReadOnly Property SourceFolderPath() As String
		Get
			Return _fi.DirectoryName
		End Get
	End Property

    Public ReadOnly Property DestFullPath() As String
        Get
            ' Joined without a separator, so DestFolderPath is expected to end with one.
            Return _DestFolderPath & _fi.Name
        End Get
    End Property

    Public ReadOnly Property DestFolderPath() As String
        Get
            Return _DestFolderPath
        End Get
    End Property

    Public ReadOnly Property DestBasePath() As String
        Get
            Return _DestBasePath
        End Get
    End Property

    Public ReadOnly Property IsDeleteDirective() As Boolean
        Get
            Return _IsDeleteDirective
        End Get
    End Property

    Public ReadOnly Property FileInfo() As PersistedFileInfo
        Get
            Return _fi
        End Get
    End Property

    Public ReadOnly Property IsContained() As Boolean
        Get
            Return _IsContained
        End Get
    End Property

    Public ReadOnly Property ContainerFileName() As String
        Get
            Return _ContainerFileName
        End Get
    End Property

    Public ReadOnly Property CompressedPath() As String
        Get
            Return _CompressedPath
        End Get
    End Property

    Public ReadOnly Property ExtractEnabled() As Boolean
        Get
            Return _ExtractEnabled
        End Get
    End Property

    Public ReadOnly Property IsDirectory() As Boolean
        Get
            Return _IsDirectory
        End Get
    End Property

    Public Property Status() As FileStatusType
        Get
            Return _Status
        End Get
        Set(ByVal Value As FileStatusType)
            _Status = Value
        End Set
    End Property

    '___________________________________________________________________
    ' |  CONSTRUCTOR METHODS   |______________________________________
    '   |_______________________|______________________________

    Public Sub New(ByVal FileName As String, ByVal SourceFolderPath As String, ByVal DestFolderPath As String, ByVal ModDate As DateTime, ByVal FileLengthInBytes As Long, ByVal Status As FileStatusType, ByVal IsCompressed As Boolean, ByVal CompressedPath As String, ByVal ContainerFileName As String, ByVal ExtractMe As Boolean, ByVal IndexInContainer As Integer, ByVal IsDirectory As Boolean)
        If IsDirectory = True Then
            ' Directories get a minimum date and zero length, and SetFlags is never run for them,
            ' so a directory record is never a delete directive.
            _fi = New PersistedFileInfo(FileName, SourceFolderPath, DateTime.MinValue, 0)
        Else
            _fi = New PersistedFileInfo(FileName, SourceFolderPath, ModDate, FileLengthInBytes)
            ' Strips any delete tag from the name before the paths are used, so DestFullPath never
            ' contains the tag.
            Me.SetFlags(True)
        End If
        _IsDirectory = IsDirectory
        _DestFolderPath = DestFolderPath
        ' Removes the length of CompressedPath from the end of DestFolderPath, which assumes the
        ' folder ends with that path. Example: "C:\Out\pkg\" (11 chars) minus "pkg\" (4 chars)
        ' gives Mid(..., 1, 7) = "C:\Out\". An empty CompressedPath leaves the full folder path.
        ' If CompressedPath is longer than the folder path, Mid gets a negative length and throws.
        _DestBasePath = Mid(DestFolderPath, 1, Len(DestFolderPath) - Len(CompressedPath))
        _Status = Status
        _IsContained = IsCompressed
        _CompressedPath = CompressedPath
        _ContainerFileName = ContainerFileName
        _ExtractEnabled = ExtractMe
        _ContainerIndex = CStr(IndexInContainer)
    End Sub

    Public Sub New(ByVal FileName As String, ByVal SourceFolderPath As String, ByVal DestFolderPath As String, ByVal ExtractMe As Boolean, ByVal IsDirectory As Boolean)
        ' Uses And rather than AndAlso, so File.Exists runs even for directories. Only an existing
        ' plain file gets real size and date read from disk. Directories and missing files get a
        ' minimum-date, zero-length placeholder.
        If System.IO.File.Exists(SourceFolderPath & FileName) And (IsDirectory = False) Then
            Me._fi = New PersistedFileInfo(New System.IO.FileInfo(SourceFolderPath & FileName))
            Me.SetFlags(False)
        Else
            Me._fi = New PersistedFileInfo(FileName, SourceFolderPath, DateTime.MinValue, 0)
            Me.SetFlags(True)
        End If
        _IsDirectory = IsDirectory
        _DestFolderPath = DestFolderPath
        ' A record that is not contained has no compressed subpath, so its base path and folder
        ' path are the same.
        _DestBasePath = _DestFolderPath
        _Status = FileStatusType.Initialized
        _IsContained = False
        _CompressedPath = ""
        _ContainerFileName = ""
        _ExtractEnabled = ExtractMe
        _ContainerIndex = CStr(-1)
    End Sub

    '___________________________________________________________________
    ' |  PUBLIC METHODS   |____________________________________________
    '   |___________________________________________________|

    Public Function CompareTo(ByVal Other As FileRecord, ByVal CompareSourcePath As Boolean) As FileCompResultType
        ' The checks run in a fixed order: uninitialized status, directory-versus-file mismatch,
        ' directory path, destination path, the optional source path, then date before size. Other
        ' acts as the destination side. An Unknown status on either record returns early without
        ' touching Status.
        If Me.Status = FileStatusType.Unknown Then
            Return FileCompResultType.SourceNotInitialized
        End If
        If Other.Status = FileStatusType.Unknown Then
            Return FileCompResultType.DestNotInitialized
        End If

        ' True when exactly one of the two records is a directory, so a directory and a file are
        ' never compared.
        If ((Me.IsDirectory = True) AndAlso (Not Other.IsDirectory = True)) _
        OrElse ((Not Me.IsDirectory = True) AndAlso (Other.IsDirectory = True)) Then
            Return FileCompResultType.NotComparable
        End If

        If ((Me.IsDirectory = True) AndAlso (Me.DestFolderPath <> Other.DestFolderPath)) Then
            Me.Status = FileStatusType.Different
            Return FileCompResultType.DestDifferentPath
        End If

        If ((Me.IsDirectory = True) AndAlso (Me.DestFolderPath = Other.DestFolderPath)) Then
            Me.Status = FileStatusType.Same
            Return FileCompResultType.Identical
        End If

        ' Full paths are compared case-insensitively, so "A.TXT" and "a.txt" in the same folder
        ' count as the same destination.
        If (Me.DestFullPath <> Other.DestFullPath) Then
            Me.Status = FileStatusType.Different
            Return FileCompResultType.DestDifferentPath
        End If

        If (CompareSourcePath AndAlso Me.SourceFullPath <> Other.SourceFullPath) Then
            Me.Status = FileStatusType.Different
            Return FileCompResultType.SourceDifferentPath
        End If

        ' Date is checked before size. If Me is dated earlier but is larger than Other, the result
        ' is DestDateLater, not DestSizeSmaller. Size only decides the result when the two dates
        ' are equal.
        If Me.FileDateUTC < Other.FileDateUTC Then
            Me.Status = FileStatusType.Different
            Return FileCompResultType.DestDateLater
        ElseIf FileLengthBytes < Other.FileLengthBytes Then
            Me.Status = FileStatusType.Different
            Return FileCompResultType.DestSizeLarger
        ElseIf Me.FileDateUTC > Other.FileDateUTC Then
            Me.Status = FileStatusType.Different
            Return FileCompResultType.DestDateEarlier
        ElseIf FileLengthBytes > Other.FileLengthBytes Then
            Me.Status = FileStatusType.Different
            Return FileCompResultType.DestSizeSmaller
        Else
            Me.Status = FileStatusType.Same
            Return FileCompResultType.Identical
        End If

    End Function

    ''' <summary>
    ''' Directories are always reported Different and delete directives are always Extra, without
    ''' looking at DestInfo. Only ordinary files reach the equality test.
    ''' </summary>
    Public Function CompareToDestination(ByVal DestInfo As System.IO.FileInfo) As FileStatusType
        If Me.IsDirectory = True Then
            Me.Status = FileStatusType.Different
            Return FileStatusType.Different
        End If
        If _IsDeleteDirective = True Then
            Me.Status = FileStatusType.Extra
            Return FileStatusType.Extra
        End If

        ' Relies on the = operator that PersistedFileInfo defines against System.IO.FileInfo; what
        ' it compares is settled there.
        If _fi = DestInfo Then
            Me.Status = FileStatusType.Same
            Return FileStatusType.Same
        Else
            Me.Status = FileStatusType.Different
            Return FileStatusType.Different
        End If
    End Function

    Public Function CompareToDestinationFolder(ByVal DestinationFolderPath As String) As FileStatusType
        ' An exact case-insensitive string comparison. A folder path that differs only by a
        ' trailing separator counts as Different.
        If DestinationFolderPath = Me._DestFolderPath Then
            Me.Status = FileStatusType.Same
            Return FileStatusType.Same
        Else
            Me.Status = FileStatusType.Different
            Return FileStatusType.Different
        End If
    End Function

    '___________________________________________________________________
    ' |  PRIVATE METHODS   |____________________________________________
    '   |__________________________________________________|

    Private Sub SetFlags(ByVal SetFileExistsFlag As Boolean)
        Dim blnValue As Boolean = False
        ' The longer tag is tested first because "!~Del" is a prefix of "!~Delete". Removing
        ' "!~Del" from "a!~Delete.txt" would leave "aete.txt". Example: "report!~Delete.txt"
        ' becomes "report.txt" and is flagged.
        If InStr(_fi.Name, "!~", CompareMethod.Text) > 0 Then
            If InStr(_fi.Name, "!~Delete", CompareMethod.Text) > 0 Then
                ' Renames the record in place, so DestFullPath and FileName never show the tag.
                ' The tag is found and replaced with text (case-insensitive) comparison.
                _fi.Name = Trim(Replace(_fi.Name, "!~Delete", "", Compare:=CompareMethod.Text))
                blnValue = True
            ElseIf InStr(_fi.Name, "!~Del", CompareMethod.Text) > 0 Then
                _fi.Name = Trim(Replace(_fi.Name, "!~Del", "", Compare:=CompareMethod.Text))
                blnValue = True
            End If
        End If
        ' A name that contains "!~" but neither tag keeps its name and is not flagged. The flag is
        ' also reset to False whenever this runs.
        _IsDeleteDirective = blnValue
    End Sub

End Class
#End Region
'-------------------------------------------------------------------------------
#Region "XPathMapping Class"
''' <summary>
''' Serializable holder for an XML path string. The path is set through XMLPath after the
''' parameterless constructor.
''' </summary>
<Serializable()> _
Public Class XPathMapping
    '  ____________________
    ' |  PRIVATE MEMBERS   |________________________________________
    '

    Private _XMLPath As String
    Private _DestFieldName As String

    '___________________________________________________________________
    ' |  PUBLIC PROPERTIES   |______________________________________
    '   | READ-ONLY PROPERTIES   |___________________________
    '   |________________________|___________________________|
    '   | WRITABLE PROPERTIES    |___________________________
    '   |________________________|___________________________|

    Public Property XMLPath() As String
        Get
            Return _XMLPath
        End Get
        Set(ByVal Value As String)
            _XMLPath = Value
        End Set
    End Property

    '___________________________________________________________________
    ' |  CONSTRUCTOR METHODS   |______________________________________
    '   |_______________________|______________________________

    Public Sub New()
    End Sub

    '___________________________________________________________________
    ' |  PUBLIC METHODS   |____________________________________________
    '   |___________________________________________________|

    '___________________________________________________________________
    ' |  PRIVATE METHODS   |____________________________________________
    '   |__________________________________________________|

End Class
#End Region
'-------------------------------------------------------------------------------
#Region "Enumerations"
Public Enum CatalogStorageType
    None = 0
    Binary = 1
    Xml = 2
End Enum

Public Enum CatalogType
    Destination = 1
    Source = 2
    Resource = 3
End Enum

''' <summary>
''' Negative values describe the destination (Other in CompareTo) as earlier, smaller, uninitialized
''' or at another path. Positive values describe it as later or larger, or describe a problem on the
''' source side. Identical is 0 and NotComparable is kept far from both ranges.
''' </summary>
Public Enum FileCompResultType
    NotComparable = -99
    Identical = 0
    DestDateEarlier = -1
    DestSizeSmaller = -2
    DestNotInitialized = -3
    DestDifferentPath = -4
    DestDateLater = 1
    DestSizeLarger = 2
    SourceNotInitialized = 3
    SourceDifferentPath = 4
End Enum

''' <summary>
''' Unknown is 0, the default for an unset field. CompareTo treats it as not initialized, which is
''' why the short constructor sets Initialized explicitly.
''' </summary>
Public Enum FileStatusType
    Unknown = 0
    Initialized = 1
    Clean = 2
    Dirty = 3
    Extra = 4
    Missing = 5
    Same = 6
    Different = 7
End Enum

''' <summary>
''' Numbering starts at 1, so a zero value does not match any named timer.
''' </summary>
Public Enum TimerType
    BuildResourceLists = 1
    CompareResourceLists = 2
    BuildSourceList = 3
    CompareSourceToDest = 4
    FileIO = 5
End Enum

#End Region
'-------------------------------------------------------------------------------
'_______________________________________________________________________
