Namespace Models

    ''' <summary>
    ''' One scheduled step of a care program, stored in CareProgramDetails. Its Guid fields point at
    ''' the program, templates and Microtic record it uses.
    ''' </summary>
    Public Class CareProgramDetail
        Inherits ObjectCrud(Of CareProgramDetail)

        Private Const TableName As String = "CareProgramDetails"

        Public Property AdjustmentNumber As Integer
        Public Property AppointmentTypeID As Guid
        Public Property CareProgramDetailID As Guid
        Public Property CareProgramID As Guid
        Public Property [Date] As Date
        Public Property DocumentTemplateID As Guid
        Public Property Email As Boolean
        Public Property EmailSmsTemplateID As Guid
        Public Property Frequency As String
        Public Property MicroTicID As Guid
        Public Property WeekNumber As Integer

        ''' <summary>
        '''     Construct from an existing database record
        ''' </summary>
        ''' <param name="drOrId">DataRow or Id</param>
        Public Sub New(drOrId As Object)
            MyBase.New(drOrId, TableName)
        End Sub

        ''' <summary>
        '''     Construct a new Model (not yet saved to database)
        ''' </summary>
        Public Sub New()
            MyBase.New(TableName)
            ' The key is made here, so a new step has its ID before it is ever saved.
            CareProgramDetailID = Guid.NewGuid
        End Sub

        Public Shared Function GetList([where] As String) As List(Of CareProgramDetail)
            Return Lists(Of CareProgramDetail).GetList(TableName, where, Nothing)
        End Function

        Private Shared ReadOnly _cache As Cache(Of CareProgramDetail) = New Cache(Of CareProgramDetail)

        ''' <summary>
        '''     Gets a cached object (with the given maximum age)
        ''' </summary>
        ''' <param name="id"></param>
        ''' <param name="maxAgeSec">maximum cache time in seconds</param>
        Public Shared Function GetCachedCareProgramDetail(id As Guid, Optional maxAgeSec As Integer = 10) As CareProgramDetail
            ' Any failure in the cache lookup comes back as Nothing, so callers must check for
            ' Nothing rather than catch an exception.
            Try
                Return _cache.GetObject(id, maxAgeSec, True).Value
            Catch
                Return Nothing
            End Try
        End Function

        '''<summary>
        ''' Get CareProgram associated with this Model (Many:1)
        '''</summary>
        Public Function CareProgram() As CareProgram
            ' Related records come from each model's cache with a 10 second limit, so an edit made
            ' elsewhere can take up to that long to show here.
            Return Models.CareProgram.GetCachedCareProgram(Me.CareProgramID, 10)
        End Function

        '''<summary>
        ''' Get DocumentTemplate associated with this Model (Many:1)
        '''</summary>
        Public Function DocumentTemplate() As DocumentTemplate
            Return Models.DocumentTemplate.GetCachedDocumentTemplate(Me.DocumentTemplateID, 10)
        End Function

        '''<summary>
        ''' Get Microtic associated with this Model (Many:1)
        '''</summary>
        Public Function Microtic() As Microtic
            Return Models.Microtic.GetCachedMicrotic(Me.MicroTicID, 10)
        End Function

        '''<summary>
        ''' Get EmailSmsTemplate associated with this Model (Many:1)
        '''</summary>
        Public Function EmailSmsTemplate() As EmailSmsTemplate
            Return Models.EmailSmsTemplate.GetCachedEmailSmsTemplate(Me.EmailSmsTemplateID, 10)
        End Function

    End Class

End Namespace
