' Packs a command code, a Guid and optional name/value parameters into a serializable object that
' turns into a single comma-separated line of text and back. ToString writes the enum's integer,
' the Guid text and a URL-encoded query string. The string constructor splits on commas and reads
' the three parts back in that order. CompareTo returns 0 only for matching content and 1
' otherwise.
Imports System.Web

<Serializable()> _
Public Class UDPCommandObject
    Implements IComparable(Of UDPCommandObject)

    Private _GUID As Guid = Guid.Empty
    Private _Command As UDPCommand
    Private _Parameters As Specialized.NameValueCollection
    Public Property Parameters() As Specialized.NameValueCollection
        Get
            Return _Parameters
        End Get
        Set(ByVal value As Specialized.NameValueCollection)
            _Parameters = value
        End Set
    End Property
    Public Property GUID() As Guid
        Get
            Return Me._GUID
        End Get
        Set(ByVal value As Guid)
            Me._GUID = value
        End Set
    End Property
    Public Property Command() As UDPCommand
        Get
            Return _Command
        End Get
        Set(ByVal value As UDPCommand)
            _Command = value
        End Set
    End Property
    Public Function CompareTo(other As UDPCommandObject) As Integer Implements IComparable(Of UDPCommandObject).CompareTo
        If other Is Nothing Then Return 1
        ' Parameters are matched by position and value only. Keys are not compared, so the same
        ' values under different keys still count as equal.
        If Me.GUID = other.GUID And Me.Command = other.Command Then
            If Me.Parameters Is Nothing And other.Parameters Is Nothing Then Return 0
            If Me.Parameters Is Nothing Or other.Parameters Is Nothing Then Return 1
            If Me.Parameters.Count <> other.Parameters.Count Then Return 1
            For i = 0 To Me.Parameters.Count - 1
                If Me.Parameters(i) <> other.Parameters(i) Then Return 1
            Next
            Return 0
        End If
        Return 1
    End Function

#Region " Format "
    Public Overrides Function ToString() As String
        ' For example, Patients with id=5 gives "1,<guid>,id=5". Guid text has no commas, so the
        ' comma split can separate the parts.
        Return CInt(Me._Command).ToString & "," & Me._GUID.ToString & "," & NVCtoString(Me._Parameters)
    End Function
    Public Sub New(ByVal FromString As String)
        ' A Nothing collection is written as an empty third part. It comes back as an empty
        ' collection, not Nothing.
        Dim s() As String = FromString.Split(","c)
        Me._Command = CType(CInt(s(0)), UDPCommand)
        Me._GUID = New Guid(s(1))
        Me._Parameters = HttpUtility.ParseQueryString(s(2))
    End Sub
    Public Sub New(ByVal Command As UDPCommand, ByVal ID As Guid, Optional ByVal Parameters As Specialized.NameValueCollection = Nothing)
        Me._Parameters = Parameters
        Me._Command = Command
        Me._GUID = ID
    End Sub
    ''' <summary>
    ''' Each pair becomes key=value with the value URL-encoded, joined by "&amp;". For example, a=1
    ''' and b=x y give "a=1&amp;b=x+y".
    ''' </summary>
    Private Function NVCtoString(ByVal nvc As Specialized.NameValueCollection) As String
        If nvc Is Nothing Then Return ""
        Dim penc As New List(Of String)
        For Each k As String In Me.Parameters
            penc.Add(k & "=" & HttpUtility.UrlEncode(Me.Parameters(k)))
        Next
        Return String.Join("&", penc.ToArray)
    End Function
#End Region

End Class

''' <summary>
''' These numbers are what ToString writes and the string constructor reads, so renumbering changes
''' the text format.
''' </summary>
Public Enum UDPCommand
    Appointments = 0
    Patients = 1
    Ledgers = 2
    ExpertSettings = 3
    ExpertCompleteOrStarted = 4
    TrainingProgress = 5
    HomepageBanner = 6
    CallingQueueUpdate = 7
    CallingQueueProcessed = 8
    DepartureStopCreated = 9
    LingoMessage = 10
    LingoUserOnline = 11
    LingoUserOffline = 12
    LingoClose = 13
    UpdateStatusChange = 14
    Shutdown = 15
    SecuritySettings = 16
    ZtNewTransaction = 17
    TableState = 18
    EmailSmsItem = 19
    ObjectChanged = 20
End Enum
