''' <summary>
''' Drives whole synchronizations inside a per-instance temporary folder named by a Guid, which
''' Dispose deletes recursively. MakeList lays out a source folder tree, an old-dated config.ini, a
''' stale destination file and a resource list naming them; Sync runs one full Compare and asserts
''' it returns Pass. Other tests exercise FileRecord's comparison order, delete-directive tags,
''' reuse of the persisted source catalog, compare-only runs and error reporting.
''' </summary>
Public Class ResourceDeltaTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' A fixed UTC time, so the copied config.ini can be checked for keeping its source's write
    ''' time.
    ''' </summary>
    Private ReadOnly Old As New DateTime(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>A source folder Tools (a.txt, Sub/b.txt), a file config.ini, and a delete directive for dest/old.txt.</summary>
    Private Function MakeList(Optional ByVal Xml As String = Nothing) As String
        Directory.CreateDirectory(Root & "/src/Tools/Sub")
        Directory.CreateDirectory(Root & "/dest")
        File.WriteAllText(Root & "/src/Tools/a.txt", "one")
        File.WriteAllText(Root & "/src/Tools/Sub/b.txt", "two")
        File.WriteAllText(Root & "/src/config.ini", "cfg")
        File.SetLastWriteTimeUtc(Root & "/src/config.ini", Old)
        ' The stale file the list's delete directive targets.
        File.WriteAllText(Root & "/dest/old.txt", "old")
        ' The delete directive names its file with a !~Delete tag and gives as Destination the
        ' folder it is removed from.
        If Xml Is Nothing Then Xml = "<ResourceList><Resource Source='" & Root & "/src/Tools' Destination='" & Root & "/dest/Tools'/>" &
            "<Resource Source='" & Root & "/src/config.ini' Destination='" & Root & "/dest'/><Resource Source='old.txt !~Delete' Destination='" & Root & "/dest'/></ResourceList>"
        File.WriteAllText(Root & "/list.xml", Xml)
        Return Root & "/list.xml"
    End Function

    Private Function Sync(ByVal List As String, Optional ByVal CompareOnly As Boolean = False) As ComparisonResults
        Dim Results As New ComparisonResults
        Assert.Equal("Pass", New ResourceDelta(List, "").Compare(Results, CompareOnly, True, New List(Of String)))
        Return Results
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub

    <Fact>
    Public Sub SyncsTheResourceListIntoItsDestinations()
        Dim Results As ComparisonResults = Sync(MakeList())
        ' On a first run no source catalog has been persisted yet, and the test expects a message
        ' saying so.
        Assert.Contains(Results.Messages, Function(Message) Message.Contains("No source catalog was found"))
        Assert.Contains(Results.Messages, Function(Message) Message.Contains("7z.dll"))
        Assert.Equal("two", File.ReadAllText(Root & "/dest/Tools/Sub/b.txt"))
        Assert.Equal("one", File.ReadAllText(Root & "/dest/Tools/a.txt"))
        Assert.Equal(Old, File.GetLastWriteTimeUtc(Root & "/dest/config.ini"))
        Assert.False(File.Exists(Root & "/dest/old.txt"))
        ' A run leaves both persisted catalogs beside the resource list.
        Assert.True(File.Exists(Root & "/Last Resource Catalog.xov"))
        Assert.True(File.Exists(Root & "/Last Master File Catalog.xov"))
        ' A second run over the synced tree reports nothing: folders exist, copies match, and
        ' old.txt is gone so its directive is not reported again.
        Assert.Empty(Sync(Root & "/list.xml").Records)
    End Sub

    <Fact>
    Public Sub FileRecordCompareToTakesItsBranchesInOrder()
        Dim Make = Function(Source As String, Dest As String, Time As DateTime, Size As Long, IsDirectory As Boolean, Status As FileStatusType) _
            New FileRecord("a.txt", Source, Dest, Time, Size, Status, False, "", "", False, 0, IsDirectory)
        Dim Record As FileRecord = Make("s\", "d\", Old, 10, False, FileStatusType.Initialized)
        Dim Other = Function(Source As String, Dest As String, Time As DateTime, Size As Long) Record.CompareTo(Make(Source, Dest, Time, Size, False, FileStatusType.Initialized), True)

        ' Initialization is checked first, source before destination, then whether both sides are
        ' files or both folders.
        Assert.Equal(FileCompResultType.SourceNotInitialized, Make("s\", "d\", Old, 10, False, FileStatusType.Unknown).CompareTo(Record, True))
        Assert.Equal(FileCompResultType.DestNotInitialized, Record.CompareTo(Make("s\", "d\", Old, 10, False, FileStatusType.Unknown), True))
        Assert.Equal(FileCompResultType.NotComparable, Record.CompareTo(Make("s\", "d\", Old, 10, True, FileStatusType.Initialized), True))
        Assert.NotEqual(FileCompResultType.DestDateEarlier, Record.CompareTo(Make("s\", "d\", Old, 10, True, FileStatusType.Initialized), True))
        Dim Folder As FileRecord = Make("s\", "d\", Old, 0, True, FileStatusType.Initialized)
        Assert.Equal(FileCompResultType.DestDifferentPath, Folder.CompareTo(Make("s\", "e\", Old, 0, True, FileStatusType.Initialized), True))
        ' Folders compare only destination paths, without regard to case: a different source and
        ' D\ against d\ are still Identical.
        Assert.Equal(FileCompResultType.Identical, Folder.CompareTo(Make("t\", "D\", Old, 0, True, FileStatusType.Initialized), True))
        ' For files the destination path is checked before the source path.
        Assert.Equal(FileCompResultType.DestDifferentPath, Other("s\", "e\", Old, 10))
        Assert.Equal(FileCompResultType.SourceDifferentPath, Other("t\", "d\", Old, 10))
        ' With CompareSourcePath False the differing source folder is ignored.
        Assert.Equal(FileCompResultType.Identical, Record.CompareTo(Make("t\", "d\", Old, 10, False, FileStatusType.Initialized), False))
        ' Date is checked before size: a later date with a smaller size reports DestDateLater.
        Assert.Equal(FileCompResultType.DestDateLater, Other("s\", "d\", Old.AddDays(1), 5))
        Assert.Equal(FileCompResultType.DestSizeLarger, Other("s\", "d\", Old, 20))
        Assert.Equal(FileCompResultType.DestDateEarlier, Other("s\", "d\", Old.AddDays(-1), 10))
        Assert.Equal(FileCompResultType.DestSizeSmaller, Other("s\", "d\", Old, 5))
        ' Each comparison also sets Status: Different after a mismatch and Same after an Identical
        ' result.
        Assert.Equal(FileStatusType.Different, Record.Status)
        ' Source paths match regardless of case.
        Assert.Equal(FileCompResultType.Identical, Other("S\", "d\", Old, 10))
        Assert.Equal(FileStatusType.Same, Record.Status)
    End Sub

    <Fact>
    Public Sub DeleteDirectiveTagsAreStrippedAndMarkTheRecordExtra()
        ' Both tag spellings, in any case, mark a directive and are stripped from the destination
        ' name.
        For Each Name As String In {"old.txt !~Delete", "old.txt !~Del", "old.txt !~delete"}
            Dim Record As New FileRecord(Name, Root & "/", Root & "/dest/", False, False)
            Assert.True(Record.IsDeleteDirective)
            Assert.Equal(Root & "/dest/old.txt", Record.DestFullPath)
            ' Extra is returned even though nothing exists at that path in this test.
            Assert.Equal(FileStatusType.Extra, Record.CompareToDestination(New FileInfo(Record.DestFullPath)))
        Next
        Assert.False(New FileRecord("old.txt", Root & "/", Root & "/dest/", False, False).IsDeleteDirective)
    End Sub

    <Fact>
    Public Sub SourceCatalogIsReusedUntilTheListOrItsVersionChanges()
        Dim List As String = MakeList()
        Sync(List)
        File.WriteAllText(Root & "/src/Tools/new.txt", "new")
        ' The list is unchanged, so the persisted source catalog is reused and new.txt, added
        ' under a listed folder, is not picked up.
        Sync(List)
        Assert.False(File.Exists(Root & "/dest/Tools/new.txt"))

        Dim Catalog As FileCatalog = Nothing
        Assert.Equal("Pass", FileCatalog.Open(CatalogType.Source, Catalog, Root & "/Last Master File Catalog.xov", Nothing))
        ' Setting the private version to 0 and saving makes the persisted catalog out of date, so
        ' the next Sync rebuilds it and copies new.txt.
        GetType(FileCatalog).GetField("_CatalogVersion", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Catalog, "0")
        Catalog.SaveAs(Root & "/Last Master File Catalog.xov")
        Sync(List)
        Assert.True(File.Exists(Root & "/dest/Tools/new.txt"))

        File.WriteAllText(Root & "/src/Tools/Sub/newer.txt", "newer")
        File.SetLastWriteTimeUtc(Root & "/src/config.ini", Old.AddDays(1))
        ' On this run both the newly added newer.txt and config.ini's later write time reach the
        ' destination.
        Sync(List)
        Assert.True(File.Exists(Root & "/dest/Tools/Sub/newer.txt"))
        Assert.Equal(Old.AddDays(1), File.GetLastWriteTimeUtc(Root & "/dest/config.ini"))
    End Sub

    <Fact>
    Public Sub CompareOnlyReportsDifferencesAndWritesNothing()
        ' Differences are still reported with their statuses, but nothing is copied, created or
        ' deleted.
        Dim Results As ComparisonResults = Sync(MakeList(), True)
        Assert.Contains(Results.Records, Function(Record) Record.Status = FileStatusType.Different AndAlso Record.FileName = "config.ini")
        Assert.Contains(Results.Records, Function(Record) Record.Status = FileStatusType.Extra AndAlso Record.FileName = "old.txt")
        Assert.True(File.Exists(Root & "/dest/old.txt"))
        Assert.False(File.Exists(Root & "/dest/config.ini"))
        Assert.False(Directory.Exists(Root & "/dest/Tools"))
    End Sub

    <Fact>
    Public Sub MissingListThrowsBadXmlFailsAndMissingSourceWarns()
        ' A missing resource list fails in the constructor, before any Compare.
        Assert.Throws(Of FileNotFoundException)(Function() New ResourceDelta(Root & "/none.xml", ""))

        Dim Results As New ComparisonResults
        ' Malformed Xml fails Compare with this prefix and persists no resource catalog.
        Assert.StartsWith("Fail: Failure while opening Resource Catalog", New ResourceDelta(MakeList("<ResourceList>"), "").Compare(Results, False, True, New List(Of String)))
        Assert.False(File.Exists(Root & "/Last Resource Catalog.xov"))

        ' A missing source file only warns, naming the file, while Compare still returns Pass.
        Results = Sync(MakeList("<ResourceList><Resource Source='" & Root & "/src/gone.txt' Destination='" & Root & "/dest'/></ResourceList>"))
        Assert.Contains(Results.Messages, Function(Message) Message.StartsWith("Warn: These sources cannot be found") AndAlso Message.Contains("gone.txt"))
    End Sub

End Class
