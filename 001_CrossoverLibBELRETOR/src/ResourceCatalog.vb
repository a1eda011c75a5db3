''' <summary>
''' The resource list: one record per resource it names. It is read from the resource list document
''' (Xml), &lt;ResourceList&gt;&lt;Resource Source="file or folder" Destination="folder"/&gt;&lt;/ResourceList&gt;,
''' or from a persisted catalog (Binary).
''' </summary>
<Serializable()> _
Public Class ResourceCatalog

    Private _CatalogVersion As String = My.Resources.ResourceCatalogCurrentVersion
    Private _ResourceListPath As String
    ''' <summary>
    ''' Initialized until CompareTo sets Same or Different, or SetDirty sets Dirty.
    ''' </summary>
    Private _Status As FileStatusType = FileStatusType.Initialized
    Private _Records As New List(Of FileRecord)
    ''' <summary>
    ''' Not serialized, and deserialization runs no field initializer, so Open must set it to Pass
    ''' after a binary read.
    ''' </summary>
    <NonSerialized()> Private _LastMessage As String = "Pass"

    Public ReadOnly Property CatalogVersion() As String
        Get
            Return _CatalogVersion
        End Get
    End Property

    Public Property ResourceListPath() As String
        Get
            Return _ResourceListPath
        End Get
        Set(ByVal Value As String)
            _ResourceListPath = Value
        End Set
    End Property

    Public ReadOnly Property Status() As FileStatusType
        Get
            Return _Status
        End Get
    End Property

    ''' <summary>"Pass", "Warn: …" or "Fail: …" from the last Open.</summary>
    Public ReadOnly Property LastMessage() As String
        Get
            Return _LastMessage
        End Get
    End Property

    Public ReadOnly Property Records() As List(Of FileRecord)
        Get
            Return _Records
        End Get
    End Property

    ''' <summary>Always hands back a catalog; a failure is told by its LastMessage.</summary>
    Public Shared Sub Open(ByVal StorageType As CatalogStorageType, ByVal FilePath As String, ByRef Catalog As ResourceCatalog)
        ' Any exception, binary or Xml, replaces Catalog with an empty catalog whose LastMessage
        ' is the Fail text, so callers always get an object.
        Try
            If StorageType = CatalogStorageType.Binary Then
                Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                    Catalog = CType(New BinaryFormatter().Deserialize(Stream), ResourceCatalog)
                End Using
                Catalog._LastMessage = "Pass"
                Return
            End If

            Catalog = New ResourceCatalog
            Catalog._ResourceListPath = FilePath
            Dim Document As New XmlDocument
            Document.Load(FilePath)
            Dim Missing As String = ""
            For Each Node As XmlElement In Document.SelectNodes("/ResourceList/Resource")
                ' Trailing separators are trimmed so a folder's last segment becomes its name:
                ' C:\src\Tools\ gives name Tools and folder C:\src\; untrimmed, GetFileName would
                ' yield no name.
                Dim Source As String = Node.GetAttribute("Source").TrimEnd("\"c, "/"c)
                Dim Destination As String = Node.GetAttribute("Destination")
                ' Destinations always end in a separator, so dest becomes dest\ and file names can
                ' be appended directly.
                If Not Destination.EndsWith("\") AndAlso Not Destination.EndsWith("/") Then Destination &= "\"
                ' Whether a record is a folder is fixed by what exists at load time; a missing
                ' folder becomes a file record and is listed as missing.
                Dim Record As New FileRecord(Path.GetFileName(Source), Path.GetDirectoryName(Source) & "\", Destination, False, Directory.Exists(Source))
                If Not Record.IsDirectory AndAlso Not Record.IsDeleteDirective AndAlso Not File.Exists(Source) Then Missing &= "; " & Source
                Catalog._Records.Add(Record)
            Next
            ' Missing sources stay in Records with only a Warn; Mid drops the leading "; ".
            If Missing <> "" Then Catalog._LastMessage = "Warn: These sources cannot be found and are not synchronized: " & Mid(Missing, 3)
        Catch ex As Exception
            Catalog = New ResourceCatalog
            Catalog._LastMessage = "Fail: " & ex.Message
        End Try
    End Sub

    Public Sub SetDirty()
        _Status = FileStatusType.Dirty
    End Sub

    ''' <summary>
    ''' Unlike FileCatalog.SaveAs, errors here are thrown to the caller rather than returned.
    ''' </summary>
    Public Sub SaveAs(ByVal FilePath As String)
        Using Stream As New FileStream(FilePath, FileMode.Create)
            Call New BinaryFormatter().Serialize(Stream, Me)
        End Using
    End Sub

    ''' <summary>Sets Status to Same when every record matches the other catalog's, else Different.</summary>
    Public Function CompareTo(ByVal Other As ResourceCatalog, ByVal CompareSourcePath As Boolean) As String
        ' Status starts Different and turns Same only after every check passes; Pass means the
        ' comparison ran, not that the catalogs match.
        _Status = FileStatusType.Different
        Try
            If Other._Records.Count <> _Records.Count Then Return "Pass"
            For Index As Integer = 0 To _Records.Count - 1
                ' Records are paired by position, so the same resources in a different order count
                ' as Different.
                If _Records(Index).CompareTo(Other._Records(Index), CompareSourcePath) <> FileCompResultType.Identical Then Return "Pass"
            Next
            _Status = FileStatusType.Same
            Return "Pass"
        Catch ex As Exception
            Return "Fail: " & ex.Message
        End Try
    End Function

End Class
