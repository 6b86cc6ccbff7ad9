Imports System.Linq

Namespace Models

    ''' <summary>
    ''' One changed row: Original is before the edit, Modified after. A Nothing side marks an add or
    ''' delete.
    ''' </summary>
    Public Class ChangeSet

        Enum States
            Deleted
            Added
            Modified
        End Enum

        Public Original As DataRow
        Public Modified As DataRow

        Public Function GetState() As States
            If Modified Is Nothing Then Return States.Deleted
            If Original Is Nothing Then Return States.Added
            Return States.Modified
        End Function

        ''' <summary>
        '''     rows in a DataTable where RowState is Added or Modified or Deleted
        ''' </summary>
        ''' <param name="dt">DataTable with changes</param>
        Private Shared Function GetChangedRows(dt As DataTable) As List(Of ChangeSet)
            Dim changeSetList As New List(Of ChangeSet)
            Dim dtChanges = dt.GetChanges
            ' GetChanges returns Nothing when the table has no pending changes, which gives an
            ' empty list.
            If dtChanges Is Nothing Then Return changeSetList
            Dim dtDeleted = GetSubRows(dtChanges, DataRowState.Deleted)
            For Each dr As DataRow In dtDeleted.Rows
                changeSetList.Add(New ChangeSet With {.Original = dr})
            Next
            Dim dtAdded = GetSubRows(dtChanges, DataRowState.Added)
            For Each dr As DataRow In dtAdded.Rows
                changeSetList.Add(New ChangeSet With {.Modified = dr})
            Next
            Dim modified = GetSubRows(dtChanges, DataViewRowState.ModifiedCurrent)
            Dim modifiedOrig = GetSubRows(dtChanges, DataViewRowState.ModifiedOriginal)
            ' Both views filter the same modified rows in table order, so index i pairs a row's
            ' old and new values.
            For i = 0 To modified.Rows.Count - 1
' ReSharper disable once RedundantCast
                changeSetList.Add(New ChangeSet With {.Original = CType(modifiedOrig.rows(i), DataRow),
                                                      .Modified = CType(modified.rows(i), DataRow)})
            Next
            Return changeSetList
        End Function

        ''' <summary>
        '''     Get all rows in a DataTable that match the given DataViewRowState
        ''' </summary>
        ''' <param name="dt">DataTable with changes</param>
        ''' <param name="rowState">DataViewRowState to filter rows</param>
        Private Shared Function GetSubRows(dt As DataTable, rowState As DataViewRowState) As Object
            Dim dv = New DataView(dt)
            dv.RowStateFilter = rowState
            Return dv.ToTable
        End Function

        ''' <summary>
        '''     Save DataTable changes to database
        ''' </summary>
        ''' <param name="tableName">database table name</param>
        Public Shared Sub SaveDataTableChanges(Of T As {ObjectCrud(Of T), New})(dt As DataTable, tableName As String)

            Dim changeSets = GetChangedRows(dt)
            For Each changeSet As ChangeSet In changeSets
                Select Case changeSet.GetState
                    Case ChangeSet.States.Deleted
                        Dim obj = DatabaseUtils.NewOfType(Of T)(changeSet.Original)
                        obj.Delete()
                    Case ChangeSet.States.Added
                        Dim obj = DatabaseUtils.NewOfType(Of T)(changeSet.Modified)
                        Dim idName = DatabaseUtils.GetIdFieldName(tableName)
                        ' Copies the grid row's key onto the object so the inserted record keeps
                        ' the ID the grid already shows. A junction has no single key: its row
                        ' already holds both of its keys.
                        If idName IsNot Nothing Then CallByName(obj, idName, CallType.Set, changeSet.Modified(idName))
                        obj.SaveAsNew()
                    Case ChangeSet.States.Modified
                        Dim objModified = DatabaseUtils.NewOfType(Of T)(changeSet.Modified)
                        Dim objOrig = DatabaseUtils.NewOfType(Of T)(changeSet.Original)
                        ' The original values are passed so the update can tell which fields
                        ' changed.
                        objModified.SaveChangedFields(objOrig)
                End Select
            Next
            ' Reached only if no save throws. After a failure, rows already saved stay saved while
            ' the table still lists them as pending.
            dt.AcceptChanges()

        End Sub

    End Class

End Namespace
