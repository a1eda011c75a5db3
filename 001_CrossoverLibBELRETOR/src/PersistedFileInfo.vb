''' <summary>
''' The facts of a file that a catalog keeps: its name, folder, last write time and length.
''' </summary>
<Serializable()> _
Public Class PersistedFileInfo

    Private _Name As String
    Private _FolderPath As String
    Private _LastWriteTimeUTC As DateTime
    Private _Length As Long

    Public Sub New(ByVal Name As String, ByVal FolderPath As String, ByVal LastWriteTimeUTC As DateTime, ByVal Length As Long)
        _Name = Name
        _FolderPath = FolderPath
        _LastWriteTimeUTC = LastWriteTimeUTC
        _Length = Length
    End Sub

    Public Sub New(ByVal Info As FileInfo)
        Me.New(Info.Name, Info.DirectoryName & "\", Info.LastWriteTimeUtc, Info.Length)
    End Sub

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public ReadOnly Property Length() As Long
        Get
            Return _Length
        End Get
    End Property

    Public ReadOnly Property LastWriteTimeUTC() As DateTime
        Get
            Return _LastWriteTimeUTC
        End Get
    End Property

    ''' <summary>The folder, with its trailing separator.</summary>
    Public ReadOnly Property DirectoryName() As String
        Get
            Return _FolderPath
        End Get
    End Property

    Public ReadOnly Property FullName() As String
        Get
            Return _FolderPath & _Name
        End Get
    End Property

    ''' <summary>
    ''' Equal when the file exists with the same length and last write time. Times are matched to the
    ''' millisecond, as a file system may keep a copied file's time less finely than the source's.
    ''' </summary>
    Public Shared Operator =(ByVal Left As PersistedFileInfo, ByVal Right As FileInfo) As Boolean
        Return Right.Exists AndAlso Right.Length = Left._Length AndAlso Math.Abs((Right.LastWriteTimeUtc - Left._LastWriteTimeUTC).Ticks) < TimeSpan.TicksPerMillisecond
    End Operator

    Public Shared Operator <>(ByVal Left As PersistedFileInfo, ByVal Right As FileInfo) As Boolean
        Return Not Left = Right
    End Operator

End Class
