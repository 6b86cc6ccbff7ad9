' Maps a PaymentMethods row to an object and translates between its stored Method text and the
' Methods enum. Loading and saving come from ObjectCrud, lookups go through Lists and a shared
' Cache, and reconcile settings are held as JSON text. GetByPrefixName turns a payment prefix into
' a method, and GetOneByMethodName finds the row with that method's stored name, inserting one
' when none exists.
Imports DAL.DatabaseUtils
Imports DAL.Models

Public Class PaymentMethod : Inherits ObjectCrud(Of PaymentMethod)

    Private Const TableName As String = "PaymentMethods"

    Public Enum Methods
        EFT
        HICAPS
        ZeroTouch
        Checkout
        PrePaidCredit
        WriteOff
        Other

        ' These should be errors, but if we throw hard errors they just crash the entire program.
        Unknown
        CreditCard
        Stripe
        Transfer
    End Enum

    Public Property Discontinued As Boolean
    Public Property IsCheque As Boolean
    Public Property IsEFTPOS As Boolean
    ' The different methods should be in a look up table that gives you a guid when you need one.
    Public Property Method As String
    Public Property PaymentMethodID As Guid
    Public Property Settings As String
    Public Property UseOtherReconcileSettings As Boolean
    Public Property OtherReconcileSettingsPmId As Guid
    Public Property ReconcileSettings As String

    ''' <summary>
    ''' Builds from a data row through ObjectCrud; PagedCollection(Of PaymentMethod) reaches this
    ''' overload via Activator.CreateInstance.
    ''' </summary>
    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub

    ''' <summary>
    ''' New records get a fresh ID here, which GetOneByMethodName relies on when it inserts a
    ''' missing method.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        PaymentMethodID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Stored names containing spaces or hyphens are matched explicitly; the rest go through
    ''' Enum.TryParse, which is case-sensitive here, so "HICAPS" or "Stripe" map directly while
    ''' "hicaps" or an empty value become Other.
    ''' </summary>
    Public Function GetMethod() As Methods
        Select Case Method
            Case "Zero-Touch"
                Return Methods.ZeroTouch
            Case "Pre-Paid Credit"
                Return Methods.PrePaidCredit
            Case "Write Off"
                Return Methods.WriteOff
            Case "Credit Card"
                Return Methods.CreditCard
            Case "Other"
                Return Methods.Other
            Case Else
                Dim e As Methods
                Return If(System.Enum.TryParse(Method, e), e, Methods.Other)
        End Select
    End Function

    ''' <summary>
    ''' Round-trips with SetReconcileSettings through the JSON text in ReconcileSettings.
    ''' </summary>
    Public Function GetReconcileSettings() As Models.ReconcileSettings
        Return Models.ReconcileSettings.FromJson(ReconcileSettings)
    End Function

    Public Sub SetReconcileSettings(rs As Models.ReconcileSettings)
        ReconcileSettings = rs.GetJson
    End Sub

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of PaymentMethod)
        Return Lists(Of PaymentMethod).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As PaymentMethod
        Return Lists(Of PaymentMethod).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(id As Guid) As PaymentMethod
        Return Lists(Of PaymentMethod).GetOne(TableName, $"PaymentMethodID = '{id}'", Nothing)
    End Function

    ''' <summary>
    ''' One cache shared by every caller of GetCached.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of PaymentMethod)

    ''' <summary>
    ''' Returns the value the cache yields for this id; maxAgeSec is passed on as its age limit.
    ''' </summary>
    Public Shared Function GetCached(id As Guid, Optional maxAgeSec As Integer = 10) As PaymentMethod
        Dim r = _cache.GetObject(id, maxAgeSec, True)
        Return r.Value
    End Function

    ''' <summary>
    ''' Inverse of GetMethod: each enum value except Unknown maps to the exact text stored in
    ''' Method, and Unknown returns Nothing without any query.
    ''' </summary>
    Public Shared Function GetOneByMethodName(methodEnum As Methods) As PaymentMethod
        Dim methodName As String
        Select Case methodEnum
            Case Methods.EFT
                methodName = "EFT"
            Case Methods.HICAPS
                methodName = "HICAPS"
            Case Methods.Checkout
                methodName = "Checkout"
            Case Methods.ZeroTouch
                methodName = "Zero-Touch"
            Case Methods.PrePaidCredit
                methodName = "Pre-Paid Credit"
            Case Methods.WriteOff
                methodName = "Write Off"
            Case Methods.Other
                methodName = "Other"
            Case Methods.CreditCard
                methodName = "Credit Card"
            Case Methods.Stripe
                methodName = "Stripe"
            Case Methods.Transfer
                methodName = "Transfer"
            Case Else
                Return Nothing
        End Select

        Dim pm = GetOne($"Method = '{methodName}'")

        ' A missing row is created with a new ID and saved, so later calls find it instead of
        ' inserting again.
        If pm Is Nothing Then
            pm = New PaymentMethod With {.Method = methodName}
            pm.Save(True)
        End If

        Return pm
    End Function

    ''' <summary>
    ''' Unlisted prefixes fall to Other, and no prefix leads to Unknown, so this never returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetByPrefixName(prefix As SystemSettings.PaymentPrefixes) As PaymentMethod
        Select Case prefix
            Case SystemSettings.PaymentPrefixes.EFT
                Return GetOneByMethodName(Methods.EFT)
            Case SystemSettings.PaymentPrefixes.HIC
                Return GetOneByMethodName(Methods.HICAPS)
            Case SystemSettings.PaymentPrefixes.PRE
                Return GetOneByMethodName(Methods.PrePaidCredit)
            Case SystemSettings.PaymentPrefixes.ZER
                Return GetOneByMethodName(Methods.ZeroTouch)
            Case SystemSettings.PaymentPrefixes.CHO
                Return GetOneByMethodName(Methods.Checkout)
            Case SystemSettings.PaymentPrefixes.WRI
                Return GetOneByMethodName(Methods.WriteOff)
            Case SystemSettings.PaymentPrefixes.STR
                Return GetOneByMethodName(Methods.Stripe)
            Case SystemSettings.PaymentPrefixes.TRA
                Return GetOneByMethodName(Methods.Transfer)
            Case Else
                Return GetOneByMethodName(Methods.Other)
        End Select
    End Function

End Class
