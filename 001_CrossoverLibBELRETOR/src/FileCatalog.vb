''' <summary>
''' The source (master) file catalog: one record per source file and folder that the resource list
''' names, built from the resource catalog it keeps.
''' </summary>
<Serializable()> _
Public Class FileCatalog

    ''' <summary>
    ''' Deserialization restores the version a catalog was saved with, not the current resource
    ''' value, so a loaded catalog shows which version wrote it.
    ''' </summary>
    Private _CatalogVersion As String = My.Resources.SourceCatalogCurrentVersion
    ''' <summary>
    ''' Serialized with the records so ValidateResourceList can check the list this catalog was
    ''' built from against the persisted one.
    ''' </summary>
    Private _ResourceCatalog As ResourceCatalog
    Private _Records As New List(Of FileRecord)

    Public ReadOnly Property CatalogVersion() As String
        Get
            Return _CatalogVersion
        End Get
    End Property

    ''' <summary>
    ''' A missing file is only a Warn and leaves Catalog untouched; Catalog changes only on a
    ''' successful read, and any read error becomes a Fail.
    ''' </summary>
    Public Shared Function Open(ByVal Type As CatalogType, ByRef Catalog As FileCatalog, ByVal FilePath As String, ByVal MirrorExceptions As List(Of String)) As String
        If Not File.Exists(FilePath) Then Return "Warn: The catalog '" & FilePath & "' cannot be found"
        Try
            Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                Catalog = CType(New BinaryFormatter().Deserialize(Stream), FileCatalog)
            End Using
            Return "Pass"
        Catch ex As Exception
            Return "Fail: " & ex.Message
        End Try
    End Function

    ''' <summary>Folders are walked with their sub folders; a name in MirrorExceptions is skipped.</summary>
    Public Function Build(ByVal Resources As ResourceCatalog, ByVal MirrorExceptions As List(Of String), ByVal Messages As List(Of String)) As String
        Try
            _ResourceCatalog = Resources
            _Records.Clear()
            For Each Record As FileRecord In Resources.Records
                If Record.IsDirectory Then
                    ' A folder record's source folder and name join back into the folder's own
                    ' path, e.g. folder C:\src\ and name Tools give C:\src\Tools, which AddFolder
                    ' walks.
                    AddFolder(Record.SourceFolderPath & Record.FileName, Record.DestFolderPath, MirrorExceptions)
                ElseIf Record.IsDeleteDirective OrElse File.Exists(Record.SourceFullPath) Then
                    ' Files are kept only as delete directives or when their source exists now, so
                    ' a vanished source is dropped here silently.
                    _Records.Add(Record)
                End If
            Next
            Return "Pass"
        Catch ex As Exception
            Return "Fail: " & ex.Message
        End Try
    End Function

    Private Sub AddFolder(ByVal SourceFolder As String, ByVal DestFolder As String, ByVal MirrorExceptions As List(Of String))
        ' Each folder's own record comes before its contents, naming it by parent and name, with
        ' the folder itself as its destination.
        _Records.Add(New FileRecord(Path.GetFileName(SourceFolder), Path.GetDirectoryName(SourceFolder) & "\", DestFolder, False, True))
        For Each FilePath As String In Directory.GetFiles(SourceFolder)
            If Not MirrorExceptions.Contains(Path.GetFileName(FilePath)) Then _Records.Add(New FileRecord(Path.GetFileName(FilePath), SourceFolder & "\", DestFolder, False, False))
        Next
        For Each FolderPath As String In Directory.GetDirectories(SourceFolder)
            ' A subfolder's destination adds its name, e.g. X\Tools\ and Sub give X\Tools\Sub\; an
            ' excepted name skips the whole subtree, though the top folder from Build is never
            ' checked.
            If Not MirrorExceptions.Contains(Path.GetFileName(FolderPath)) Then AddFolder(FolderPath, DestFolder & Path.GetFileName(FolderPath) & "\", MirrorExceptions)
        Next
    End Sub

    Public Function SaveAs(ByVal FilePath As String) As String
        Try
            Using Stream As New FileStream(FilePath, FileMode.Create)
                Call New BinaryFormatter().Serialize(Stream, Me)
            End Using
            Return "Pass"
        Catch ex As Exception
            Return "Fail: " & ex.Message
        End Try
    End Function

    ''' <summary>True when the persisted resource catalog still matches the one this catalog was built from.</summary>
    Public Function ValidateResourceList(ByVal FilePath As String) As Boolean
        Dim Persisted As ResourceCatalog = Nothing
        ' Open always hands back a catalog, so a failed read shows only as a LastMessage other
        ' than Pass.
        ResourceCatalog.Open(CatalogStorageType.Binary, FilePath, Persisted)
        If _ResourceCatalog Is Nothing OrElse Persisted.LastMessage <> "Pass" Then Return False
        ' Source paths are compared too; Same needs the same resources in the same order.
        Persisted.CompareTo(_ResourceCatalog, True)
        Return Persisted.Status = FileStatusType.Same
    End Function

    ''' <summary>
    ''' Adds to Results every record whose destination differs, is missing or is to be deleted. With
    ''' Upgrade, copies those files (keeping the source's last write time), creates those folders and
    ''' deletes the files of delete directives.
    ''' </summary>
    Public Function CompareToDestination(ByVal Upgrade As Boolean, ByVal Results As ComparisonResults) As String
        ' Errors are collected per record so one failing file does not stop the others; each adds
        ' "; path: message" to the final Fail text.
        Dim Failures As String = ""
        For Each Record As FileRecord In _Records
            Try
                If Record.IsDirectory Then
                    Record.Status = If(Directory.Exists(Record.DestFolderPath), FileStatusType.Same, FileStatusType.Missing)
                    If Record.Status = FileStatusType.Missing Then
                        Results.Records.Add(Record)
                        If Upgrade Then Directory.CreateDirectory(Record.DestFolderPath)
                    End If
                ElseIf Record.CompareToDestination(New FileInfo(Record.DestFullPath)) = FileStatusType.Extra Then
                    If File.Exists(Record.DestFullPath) Then
                        Results.Records.Add(Record)
                        If Upgrade Then File.Delete(Record.DestFullPath)
                    End If
                ElseIf Record.Status = FileStatusType.Different Then
                    Results.Records.Add(Record)
                    If Upgrade Then
                        ' The destination folder is created first since File.Copy cannot create
                        ' it; CreateDirectory does nothing when it already exists.
                        Directory.CreateDirectory(Record.DestFolderPath)
                        File.Copy(Record.SourceFullPath, Record.DestFullPath, True)
                        File.SetLastWriteTimeUtc(Record.DestFullPath, File.GetLastWriteTimeUtc(Record.SourceFullPath))
                    End If
                End If
            Catch ex As Exception
                Failures &= "; " & Record.DestFullPath & ": " & ex.Message
            End Try
        Next
        If Failures = "" Then Return "Pass"
        Return "Fail: Files could not be synchronized" & Failures
    End Function

End Class
