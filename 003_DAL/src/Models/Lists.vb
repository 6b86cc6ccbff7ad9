' A generic loader builds SELECT text from a table name plus optional filter and sort text, and
' runs it through DatabaseUtils. Each returned DataRow becomes a T through T's one-argument
' constructor. The New constraint only promises a parameterless constructor, so each T used here
' must also accept a DataRow.
Imports System.Text

Namespace Models
Public Class Lists(Of T As New)
    ''' <summary>
    ''' Filter and sort text go into the query as given, and blank ones are left out. For example,
    ''' ("Ledgers", "Paid = 0") becomes "Select * from Ledgers WHERE Paid = 0". An empty result
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function GetList(ByVal tableName As String,
                                  Optional ByVal where As String = Nothing,
                                  Optional ByVal orderBy As String = Nothing) As List(Of T)
        Dim sqlStatement As StringBuilder = New StringBuilder
        sqlStatement.AppendFormat("Select * from {0}", tableName)

        If Not String.IsNullOrWhiteSpace(where) Then
            sqlStatement.AppendFormat(" WHERE {0}", where)
        End If
        If Not String.IsNullOrWhiteSpace(orderBy) Then
            sqlStatement.AppendFormat(" ORDER BY {0}", orderBy)
        End If

        Dim dt As DataTable = DatabaseUtils.GetDataTable(sqlStatement.ToString, False)
        Return (From dr As DataRow In dt.Rows Select GetNew(dr)).ToList
    End Function

    Private Shared Function GetNew(ByVal dr As DataRow) As T
        If dr Is Nothing Then Return Nothing
        ' Activator looks up a public constructor that takes a DataRow and throws when T has none.
        Return CType(Activator.CreateInstance(GetType(T), New Object() {dr}), T)
    End Function

    ''' <summary>
    ''' TOP(1) keeps one row, and without orderBy the database decides which row that is; Nothing
    ''' comes back when no row matches.
    ''' </summary>
    Public Shared Function GetOne(ByVal tableName As String, Optional ByVal where As String = Nothing,
                                  Optional ByVal orderBy As String = Nothing) As T
        Dim sqlStatement As StringBuilder = New StringBuilder
        sqlStatement.AppendFormat("Select TOP(1) * from {0}", tableName)

        If Not String.IsNullOrWhiteSpace(where) Then
            sqlStatement.AppendFormat(" WHERE {0}", where)
        End If
        If Not String.IsNullOrWhiteSpace(orderBy) Then
            sqlStatement.AppendFormat(" ORDER BY {0}", orderBy)
        End If

        Dim dr As DataRow = DatabaseUtils.GetDataRow(sqlStatement.ToString)
        If dr IsNot Nothing Then
            Return GetNew(dr)
        End If

        Return Nothing
    End Function

End Class
End Namespace
