''' <summary>Syncs the files a resource list names: Example.exe ResourceList.xml [/CompareOnly]</summary>
Module Program

    Sub Main(ByVal Args As String())
        ' The second argument is lowered before matching, so /CompareOnly in any case turns on
        ' compare-only; any other second argument is ignored.
        Dim CompareOnly As Boolean = Args.Length > 1 AndAlso Args(1).ToLower() = "/compareonly"
        Dim Results As New ComparisonResults
        Dim Result As String = New ResourceDelta(IO.Path.GetFullPath(Args(0)), "").Compare(Results, CompareOnly, True, New List(Of String))
        Console.WriteLine(Result)
        For Each Message As String In Results.Messages
            Console.WriteLine(Message)
        Next
        For Each Record As FileRecord In Results.Records
            ' Folder records print their destination folder, file records their full destination
            ' path.
            Console.WriteLine(Record.Status.ToString() & ": " & If(Record.IsDirectory, Record.DestFolderPath, Record.DestFullPath))
        Next
    End Sub

End Module
