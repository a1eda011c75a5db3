' Compares a resource list document with a catalog of source files and, unless told only to
' compare, updates the destination files. The constructor checks that the resource document
' exists, finds a 7z.dll, and chooses the source catalog path: either the one supplied or a
' default name in the resource document's folder. Any warnings go into a shared Messages list.
' Compare then reports those warnings once, opens the XML resource list and checks it against the
' previously persisted binary catalog, and saves the list when it has changed. It then opens,
' reuses or rebuilds the source catalog before comparing against the destination. Status strings
' start with "Pass", "Warn" or "Fail" and a ": ", and Option Compare Text makes the tests on them
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Windows.Forms
Imports CabLib

Public Class ResourceDelta

#Region "Members"

    ''' <summary>
    ''' Holds warnings queued by the constructor and DetectSevenZipLibrarySupport until the first
    ''' Compare call. Compare also reuses it as a buffer for messages from SourceCatalog.Build.
    ''' </summary>
    Private Messages As List(Of String)

    Private _Extracter As New Extract

    Private _ResourceListFolderPath As String
    Private _ResourceListFileName As String
    Private _SrcCatalogFullPath As String
    ''' <summary>
    ''' Filled ByRef by FileCatalog.Open inside Compare, and replaced with a new instance whenever
    ''' the catalog has to be rebuilt.
    ''' </summary>
    Private SourceCatalog As FileCatalog

    Private _IgnoreInvalidCABs As Boolean
    ''' <summary>
    ''' Set when a constructor-time warning was queued. Compare resets it after reporting, so those
    ''' warnings reach Results only once per instance.
    ''' </summary>
    Private _StartupMessages As Boolean

#End Region

#Region "Properties"

    ''' <summary>Files that cannot be extracted because the cab is invalid will not be included for publishing</summary>
    Public Property IgnoreInvalidCompressedFiles As Boolean
        Get
            Return _IgnoreInvalidCABs
        End Get
        Set(ByVal value As Boolean)
            _IgnoreInvalidCABs = value
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New(ByVal ResourceDocFullPath As String, ByVal SourceCatalogFullPath As String)

        ' Turning Nothing into "" sends construction to the default-location branch without adding
        ' the "cannot be found" warning.
        If SourceCatalogFullPath Is Nothing Then SourceCatalogFullPath = ""
        If Not File.Exists(ResourceDocFullPath) Then Throw New FileNotFoundException("The Resource file '" & ResourceDocFullPath & "' could not be found")

        _ResourceListFileName = Path.GetFileName(ResourceDocFullPath)
        ' The trailing backslash lets file names be joined to this folder by plain concatenation
        ' throughout the class.
        _ResourceListFolderPath = Path.GetDirectoryName(ResourceDocFullPath) & "\"

        ' Must be created before DetectSevenZipLibrarySupport runs, because that method may add a
        ' warning to it.
        Messages = New List(Of String)

        'Detect if software can read seven zip formats
        DetectSevenZipLibrarySupport()

        'Detect the source file catalog
        If File.Exists(SourceCatalogFullPath) Then
            _SrcCatalogFullPath = SourceCatalogFullPath
        Else
            ' The warning is raised only when a path was actually given; an empty path falls back
            ' to the default without comment.
            If SourceCatalogFullPath <> "" Then
                Messages.Add("Warn: The source catalog '" & SourceCatalogFullPath & "' cannot be found; if a source catalog exists at the default location, this will be used instead")
                _StartupMessages = True
            End If

            ' Is an exiting source catalog in the document directory?
            If Not File.Exists(_ResourceListFolderPath & My.Resources.SourceCatalogDefaultFileName) Then
                ' The default path is still assigned below even when no file exists there; Compare
                ' decides later whether to build a new catalog.
                Messages.Add("Warn: No source catalog was found at '" & _ResourceListFolderPath & My.Resources.SourceCatalogDefaultFileName & "'; A new source catalog will be built")
                _StartupMessages = True
            End If

            ' Start a comparison reusing or building the source catalog
            _SrcCatalogFullPath = _ResourceListFolderPath & My.Resources.SourceCatalogDefaultFileName

        End If

    End Sub

#End Region


#Region "Build"

    'Compares the resource list with the source catalog
    Public Function Compare(ByRef Results As ComparisonResults, ByVal CompareOnly As Boolean, MirrorSubFolders As Boolean, ByVal MirrorExceptions As List(Of String)) As String
        Dim RL As ResourceCatalog = Nothing
        Dim LastRL As ResourceCatalog = Nothing
        Dim Result As String = ""

        Try

            ' Clearing first means Results holds only the messages from this call.
            Results.Clear()

            'Report any constructor warnings
            If _StartupMessages Then
                Results.AppendMessages(Messages)
                _StartupMessages = False
            End If

            Messages.Clear()

            'Does the Resource List exist for the compare
            If Not System.IO.File.Exists(_ResourceListFolderPath & _ResourceListFileName) Then
                Result = "Fail: Resource Catalog cannot be found"
                Results.AddMessage(Result)
                ' This early return still runs the Finally block, and because Result is not "Pass"
                ' that block deletes "Last Resource Catalog.xov".
                Return Result
            End If

            'Open the Resource List
            ResourceCatalog.Open(CatalogStorageType.Xml, _ResourceListFolderPath & _ResourceListFileName, RL)
            ' The first four characters give the status. For example, "Fail: bad xml" yields
            ' "Fail", and Mid from character 7 yields "bad xml".
            Result = Microsoft.VisualBasic.Left(RL.LastMessage, 4)

            Select Case Result
                Case "Fail"
                    Result = "Fail: Failure while opening Resource Catalog: " & Mid(RL.LastMessage, 7)
                    Results.AddMessage(Result)
                    Return Result
                Case "Warn"
                    Results.AddMessage(RL.LastMessage)
            End Select

            ' Checks whether a catalog persisted by an earlier run exists to compare against.
            If System.IO.File.Exists(_ResourceListFolderPath & "Last Resource Catalog.xov") Then

                'Open the last dev Resource List
                ResourceCatalog.Open(CatalogStorageType.Binary, _ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName, LastRL)

                If LastRL.LastMessage.StartsWith("Fail") Then
                    Results.AddMessage("Warn: An existing resource catalog could not be loaded for comparison due to error: " & Mid(LastRL.LastMessage, 7) & ". If this problem persists, please contact a Bluefield Tools developer regarding 'CrossOver LAST RESOURCE CATALOG xov files'. This problem will not prevent files from being synchronized but may impact performance")
                    ' When the persisted catalog cannot be read, the current list is marked dirty
                    ' and saved under the default name, so the next run has a readable baseline.
                    RL.SetDirty()
                    RL.ResourceListPath = _ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName
                    RL.SaveAs(_ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName)

                ElseIf LastRL.CatalogVersion = My.Resources.ResourceCatalogCurrentVersion Then

                    'Compare the last resource list with current
                    Result = RL.CompareTo(LastRL, True)

                    ' The list is saved only when the comparison found a difference. If CompareTo
                    ' did not return "Pass", a warning is added but the save still happens.
                    If RL.Status <> FileStatusType.Same Then
                        If Result <> "Pass" Then Results.AddMessage("Warn: The persisted resource could not be compared due to error " & Mid(Result, 7))
                        RL.ResourceListPath = _ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName
                        RL.SaveAs(_ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName)
                    End If

                Else
                    ' A catalog saved under a different version is not compared; the current list
                    ' is marked dirty and overwrites it.
                    RL.SetDirty()
                    RL.ResourceListPath = _ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName
                    RL.SaveAs(_ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName)
                End If

            Else

                'No last Resource Catalog
                RL.ResourceListPath = _ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName
                ' On a first run the current list becomes the persisted baseline.
                RL.SaveAs(_ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName)

            End If

            'Open the existing source file catalog
            Result = FileCatalog.Open(CatalogType.Source, SourceCatalog, _SrcCatalogFullPath, MirrorExceptions)
            Dim ResultType As String = Microsoft.VisualBasic.Left(Result, 4)

            ' The source catalog is rebuilt when opening it warned or failed, or when its stored
            ' version differs from the current one.
            If ResultType = "Warn" OrElse ResultType = "Fail" OrElse SourceCatalog.CatalogVersion <> My.Resources.SourceCatalogCurrentVersion Then
                'Open or version error; creating the source catalog
                If ResultType = "Warn" OrElse ResultType = "Fail" Then Results.AddMessage("Warn: An existing master source file catalog could not be loaded for comparison due to error: " & Mid(Result, 7) & ". If this problem persists, please contact a Bluefield Tools developer regarding 'CrossOver LAST MASTER FILE CATALOG xov files'. This problem will not prevent files from being synchronized but may impact performance")
                SourceCatalog = New FileCatalog
                ' Build writes into Messages; these are copied into Results and the buffer is
                ' cleared for later use.
                Result = SourceCatalog.Build(RL, MirrorExceptions, Messages)
                Results.AppendMessages(Messages)
                Messages.Clear()

                If Result = "Pass" Then
                    Result = SourceCatalog.SaveAs(_SrcCatalogFullPath)
                    If Result <> "Pass" Then Results.AddMessage("Warn: Source Catalog could not be saved - " & Mid(Result, 7))
                Else
                    Results.AddMessage(Result)
                    Return Result
                End If
            Else
                ' A true result means the opened source catalog still matches the persisted
                ' resource catalog and can be reused as it is.
                If SourceCatalog.ValidateResourceList(_ResourceListFolderPath & My.Resources.ResourceCatalogDefaultFileName) Then
                    'no action required
                Else
                    'Build source catalog
                    Result = SourceCatalog.Build(RL, MirrorExceptions, Messages)
                    If Result = "Pass" Then
                        Dim SaveResult As String = SourceCatalog.SaveAs(_SrcCatalogFullPath)
                        If SaveResult <> "Pass" Then Results.AddMessage("Warn: Source Catalog could not be saved - " & Mid(SaveResult, 7))
                    End If
                End If
            End If

            ' At this point Result holds the Open result when the catalog was reused, or the Build
            ' or SaveAs result otherwise.
            If Microsoft.VisualBasic.Left(Result, 4) <> "Pass" Then
                Results.AddMessage(Result)
                Return Result
            End If

            'Compare File Catalog with status quo; upgrade source files
            Result = SourceCatalog.CompareToDestination(Not CompareOnly, Results)
            If Result <> "Pass" Then
                Results.AddMessage(Result)
            End If

        Catch ex As Exception
            ' The exception text becomes the return value. Because it is not "Pass", the Finally
            ' block deletes the persisted last resource catalog, and the next run then takes the
            ' no-last-catalog branch.
            Result = "Fail: (ResourceDelta Compare): Comparison failed due to error: " & ex.Message

        Finally
            'Clean up
            If Result <> "Pass" AndAlso System.IO.File.Exists(_ResourceListFolderPath & "Last Resource Catalog.xov") Then System.IO.File.Delete(_ResourceListFolderPath & "Last Resource Catalog.xov")
        End Try


        'We have completed the command
        Return Result
    End Function

#End Region

#Region "Seven Zip"

    ''' <summary>
    ''' Determine if the local machine has a working SevenZip library
    ''' </summary>
    ''' <remarks>
    ''' Supports both PowerArchiver and 7Zip versions
    ''' http://www.powerarchiver.de
    ''' http://www.7-zip.org/
    ''' </remarks>
    Private Sub DetectSevenZipLibrarySupport()

        'Software can only extract SevenZip (PowerArchiver format) if a valid 7z.dll file exists
        'This file could be in the system %Path%, application path or Program Files\PowerArcheriver\7za.dll (PowerArchiver 15)

        If File.Exists(Application.StartupPath & "\7z.dll") Then 'Local (Debug version under solution directory, or current directory
            ' The locations are tried in order: the application folder, then the standard install
            ' path, then the legacy path. The first match sets the library path.
            My.Settings.SevenZipSupportedLocally = True
            My.Settings.SevenZipLibraryPath = Application.StartupPath & "\7z.dll"
        ElseIf File.Exists(My.Settings.SevenZipStandardDefaultPath) Then 'Normal install
            My.Settings.SevenZipSupportedLocally = True
            My.Settings.SevenZipLibraryPath = My.Settings.SevenZipStandardDefaultPath
        ElseIf File.Exists(My.Settings.SevenZipPowerArchiverDefaultPath) Then 'Legacy install
            My.Settings.SevenZipSupportedLocally = True
            My.Settings.SevenZipLibraryPath = My.Settings.SevenZipPowerArchiverDefaultPath
        Else
            ' The flag is set so that Compare passes this warning on to its Results.
            Messages.Add("Warn: A SevenZip library (7z.dll) is not detected; compressed 7z files cannot be uncompressed. if there are .7z file in the Resource List, an exception will be thrown")
            _StartupMessages = True
        End If

    End Sub

#End Region

End Class
