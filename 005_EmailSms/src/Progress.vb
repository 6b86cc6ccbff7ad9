Imports System.ComponentModel

Namespace Progress
    ''' <summary>
    ''' Counts the steps of a job of known size and raises the percentage done with "i of n".
    ''' </summary>
    Public Class Reporter
        Public Event ProgressChanged(status As ProgressChangedEventArgs)

        Private ReadOnly _total As Integer
        Private _done As Integer

        Public Sub New(total As Integer)
            _total = total
        End Sub

        Public Sub IncrementProgress()
            _done += 1
            Dim pct = If(_total = 0, 100, Math.Min(100, _done * 100 \ _total))
            RaiseEvent ProgressChanged(New ProgressChangedEventArgs(pct, $"{_done} of {_total}"))
        End Sub
    End Class
End Namespace
