''' <summary>
''' Checks the retry helpers and the debouncer by counting how often an action runs. Retry repeats
''' only errors whose message contains the given phrase, or any error when the phrase is Nothing,
''' and rethrows the last error once it runs out of tries. DeadlockRetry repeats only deadlock
''' messages, with a limit of five failures. Debounce runs a burst of calls once, after the last
''' call, and each debounced action keeps its own timer.
''' </summary>
Public Class RetriesTests

    ' An action that fails the first `failures` times with message.
    Private Shared Function Failing(tries As Integer(), failures As Integer, message As String) As Action
        Return Sub()
                   ' The counter is a one-element array, so the caller can read it after the
                   ' lambda has run.
                   tries(0) += 1
                   If tries(0) <= failures Then Throw New Exception($"{message} {tries(0)}")
               End Sub
    End Function

    <Fact>
    Public Sub RetryRepeatsOnlyErrorsWithThePhrase()
        ' With the phrase "locked" or with Nothing, both failures are retried and the third try
        ' succeeds, so Nothing matches any message.
        For Each phrase In {"locked", Nothing}
            Dim tries = {0}
            Retry(Failing(tries, 2, "row locked"), phrase, 1)
            Assert.Equal(3, tries(0))
        Next
        Dim once = {0}
        ' A message without the phrase is thrown on the first try, with no retry.
        Assert.Throws(Of Exception)(Sub() Retry(Failing(once, 2, "timeout"), "locked", 1))
        Assert.Equal(1, once(0))
    End Sub

    <Fact>
    Public Sub RetryRethrowsTheLastErrorAfterMaxTriesWithGrowingWaits()
        Dim tries = {0}
        Dim sw = Stopwatch.StartNew()
        Dim ex = Assert.Throws(Of Exception)(Sub() Retry(Failing(tries, 9, "locked"), "locked", 100, 3, 2))
        Assert.Equal(("locked 3", 3), (ex.Message, tries(0)))
        ' Waits of 100, 200 and 400 ms, each times 0.7 to 0.9.
        Assert.InRange(sw.ElapsedMilliseconds, 480L, 1500L)
    End Sub

    <Fact>
    Public Sub DeadlockRetryRepeatsOnlyDeadlocks()
        Dim tries = {0}
        ' One deadlock and then a success makes two tries, but a timeout message fails at once.
        DeadlockRetry(Failing(tries, 1, "Transaction was deadlocked"))
        Assert.Equal(2, tries(0))
        Dim once = {0}
        Assert.Throws(Of Exception)(Sub() DeadlockRetry(Failing(once, 1, "timeout")))
        Assert.Equal(1, once(0))
    End Sub

    <Fact>
    Public Sub DeadlockRetryOfTReturnsTheValueOrRethrowsTheFifthDeadlock()
        Dim tries = 0
        Dim f = Function()
                    tries += 1
                    If tries <> 2 Then Throw New Exception("deadlocked")
                    Return 7
                End Function
        ' f succeeds only on its second call and returns 7. The counter is shared, so the next
        ' DeadlockRetry starts at 3 and fails five times, up to 7, before the last deadlock is
        ' rethrown.
        Assert.Equal(7, DeadlockRetry(Of Integer)(f))
        Assert.Equal("deadlocked", Assert.Throws(Of Exception)(Function() DeadlockRetry(Of Integer)(f)).Message)
        Assert.Equal(7, tries)
        ' An error without the deadlock wording, here from First on an empty sequence, escapes
        ' with its own type.
        Assert.Throws(Of InvalidOperationException)(Sub() DeadlockRetry(Of Integer)(Function() {0}.Skip(1).First()))
    End Sub

    <Fact>
    Public Sub DebounceRunsABurstOnceAfterTheLastCall()
        Dim count = 0
        ' Calls 50 ms apart keep restarting the 200 ms wait, so nothing runs during the burst and
        ' it runs once after it. A later call runs the action again.
        Dim d = Debounce(Sub() Threading.Interlocked.Increment(count), 200)
        For i = 1 To 3
            d()
            Threading.Thread.Sleep(50)
        Next
        Assert.Equal(0, count)
        Threading.Thread.Sleep(600)
        Assert.Equal(1, count)
        d()
        Threading.Thread.Sleep(600)
        Assert.Equal(2, count)
    End Sub

    <Fact>
    Public Sub DebouncedActionsDoNotCancelEachOther()
        Dim counts = {0, 0}
        ' The two debouncers are created separately, and each must still fire its own pending
        ' call.
        Dim d1 = Debounce(Sub() counts(0) += 1, 100), d2 = Debounce(Sub() counts(1) += 1, 100)
        d1()
        d2()
        Threading.Thread.Sleep(500)
        Assert.Equal({1, 1}, counts)
    End Sub

End Class
