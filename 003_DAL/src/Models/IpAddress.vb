Namespace Models
''' <summary>
''' A running instance's UDP address, registered by Udp.clsUDP in table IPAddresses.
''' </summary>
Public Class IpAddress
    Inherits ObjectCrud(Of IpAddress)

    ''' <summary>
    ''' Both constructors and GetList pass this name, so loading and listing IpAddress rows always
    ''' use table IPAddresses.
    ''' </summary>
    Private Const TableName As String = "IPAddresses"

    Public Property ID As Integer
    Public Property InstanceID As Guid
    Public Property InstanceName As String
    Public Property IPAddress As String
    Public Property LastConnected As Date
    Public Property pid As Integer
    Public Property Port As Integer

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    ''' <summary>
    ''' No key is assigned here, because ID is an Integer; the Guid-keyed models in this folder
    ''' generate theirs in this constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
    End Sub

    ''' <summary>
    ''' where and orderBy are passed to Lists as given.
    ''' </summary>
    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of IpAddress)
        Return Lists(Of IpAddress).GetList(TableName, where, orderBy)
    End Function

End Class
End Namespace
