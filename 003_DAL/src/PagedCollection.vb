' Loads one page of table rows into typed objects and tracks where that page sits within the
' filtered total. The constructor calls Load at once. LoadNextPage and LoadPreviousPage move Skip
' by Take and reload, with AtEnd and AtStart guarding each move. Where and OrderBy are raw SQL
' fragments appended to the query text.
Imports System.Text

Imports System.Linq

Public Class PagedCollection(Of T)
    Private _tableName As String

    Public Property Collection As List(Of T)
    Public Property Skip As Integer
    Public Property Take As Integer
    Public Property TotalCount As Integer
    Public Property Where As String
    Public Property OrderBy As String

    Public Sub New(tableName As String, where As String, Optional orderBy As String = Nothing, Optional take As Integer = 200, Optional skip As Integer = 0)
        _tableName = tableName
        Me.Where = where

        Me.OrderBy = orderBy
        ' SQL Server's OFFSET/FETCH needs ORDER BY, so without an ordering Take is 0, every
        ' matching row loads and no count query runs.
        Me.Take = If(String.IsNullOrWhiteSpace(orderBy), 0, take)
        Me.Skip = skip

        Load()
    End Sub

    Public Overrides Function ToString() As String
        Dim skipAdjusted = Skip + 1
        ' Skip 200, Take 200, TotalCount 350 gives "201-350 of 350".
        Dim takeAdjusted = Math.Min(Skip + Take, TotalCount)
        Return $"{skipAdjusted}-{takeAdjusted} of {TotalCount}"
    End Function

    Public Function AtStart() As Boolean
        Return Skip = 0
    End Function


    Public Function AtEnd() As Boolean
        Return (Skip + Take) >= TotalCount
    End Function


    Public Sub LoadNextPage()
        If AtEnd() Then Return
        Skip += Take
        Load()
    End Sub

    Public Sub LoadPreviousPage()
        If AtStart() Then Return
        Skip = Math.Max(0, Skip - Take)
        Load()
    End Sub

    Public Sub Load()
        Dim sql As New StringBuilder

        sql.AppendFormat("SELECT * FROM {0}", _tableName)

        If Not String.IsNullOrWhiteSpace(Where) Then
            sql.AppendFormat(" WHERE {0}", Where)
        End If

        If Not String.IsNullOrWhiteSpace(OrderBy) Then
            sql.AppendFormat(" ORDER BY {0}", OrderBy)

            If Take > 0 Then
                sql.AppendFormat(" OFFSET {0} ROWS FETCH NEXT {1} ROWS ONLY", Skip, Take)
            End If
        End If

        Dim dt = DatabaseUtils.GetDataTable(sql.ToString, False)
        ' T needs a public constructor accepting the DataRow, such as PaymentMethod's New(dr As
        ' Object).
        Collection = (From dr As DataRow In dt.Rows Select CType(Activator.CreateInstance(GetType(T), dr), T)).ToList

        If Take > 0 Then
            Dim countSql = $"SELECT COUNT(*) FROM {_tableName}"
            If Not String.IsNullOrWhiteSpace(Where) Then countSql &= $" WHERE {Where}"
            TotalCount = DatabaseUtils.ExecuteScalarAsInteger(countSql)
        End If
    End Sub
End Class
