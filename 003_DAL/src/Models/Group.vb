' Group maps one record of the Groups table, carrying a name, a homepage and a set of permission
' flags, and is built from an existing record or created new with a fresh key. Lists of groups are
' queried through Lists, and single groups can be read through a per-type cache. Edits made in a
' grid's DataTable are written back by handing the table to ChangeSet, which deletes, inserts or
' updates one Group per changed row.
Namespace Models

    Public Class Group
        Inherits ObjectCrud(Of Group)

        Private Const TableName As String = "Groups"

        Public Property CanAdmin As Boolean
        Public Property CanBroadcastDocAndSms As Boolean
        Public Property CanClinical As Boolean
        Public Property CanCloudRetrieve As Boolean
        Public Property CanCloudSend As Boolean
        Public Property CanExportPatientDetails As Boolean
        Public Property CanPromotions As Boolean
        Public Property CanRemoteShutdown As Boolean
        Public Property CanReportAdministration As Boolean
        Public Property CanReportEducation As Boolean
        Public Property CanReportFinancial As Boolean
        Public Property CanReportMailMerge As Boolean
        Public Property CanReportOthers As Boolean
        Public Property CanReportOthersLookbackDays As Integer
        Public Property CanReportPerformance As Boolean
        Public Property CanReportZt As Boolean
        Public Property CanSettingsGeneral As Boolean
        Public Property CanSettingsSecurity As Boolean
        Public Property CanTransDeleteHicaps As Boolean
        Public Property CanTransRefund As Boolean
        Public Property CanTransTransfer As Boolean
        Public Property CanTransWriteoff As Boolean
        Public Property CanUnpackUpdate As Boolean
        Public Property CanZtMonitor As Boolean

        Public Property GroupID As Guid

        Public Property GroupName As String
        Public Property Homepage As String

        ''' <summary>
        '''     Construct from an existing database record
        ''' </summary>
        ''' <param name="idDrXml">DataRow or XML string or Guid Id</param>
        Public Sub New(idDrXml As Object)
            MyBase.New(idDrXml, TableName)
        End Sub

        ''' <summary>
        '''     Construct a new Model (not yet saved to database)
        ''' </summary>
        Public Sub New()
            MyBase.New(TableName)
            ' Only this constructor assigns a key here, so an unsaved group already has the
            ' GroupID it will be inserted with.
            GroupID = Guid.NewGuid
        End Sub

        Public Shared Function GetList(Optional [where] As String = Nothing,
                                       Optional orderBy As String = Nothing) As List(Of Group)
            Return Lists(Of Group).GetList(TableName, where, orderBy)
        End Function

        Public Shared Function GetOne(Optional [where] As String = Nothing, Optional orderBy As String = Nothing) As Group
            Return Lists(Of Group).GetOne(TableName, where, orderBy)
        End Function

        ''' <summary>
        ''' Shared by every caller, so each process holds one cache for all groups.
        ''' </summary>
        Private Shared ReadOnly _cache As Cache(Of Group) = New Cache(Of Group)

        ''' <summary>
        '''     Gets a cached object (with the given maximum age)
        ''' </summary>
        ''' <param name="id"></param>
        ''' <param name="maxAgeSec">maximum cache time in seconds</param>
        Public Shared Function GetCachedGroup(id As Guid, Optional maxAgeSec As Integer = 30) As Group
            ' Unlike CareProgramDetail's cached getter, there is no Try here, so any exception
            ' from the cache reaches the caller instead of becoming Nothing.
            Return _cache.GetObject(id, maxAgeSec, True).Value
        End Function

        '''<summary>
        ''' Save DataTable changes 
        '''</summary>
        Public Shared Sub SaveDataTableChanges(dt As DataTable)
            ' TableName lets ChangeSet find the ID field to copy onto added rows; it then calls
            ' AcceptChanges on dt, so a second call with the same table saves nothing.
            ChangeSet.SaveDataTableChanges(Of Group)(dt, TableName)
        End Sub

    End Class

End Namespace
