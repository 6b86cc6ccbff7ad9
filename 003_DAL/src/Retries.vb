' Runs an action again when it throws, sleeping between attempts, and wraps actions so that a
' burst of calls fires them once. Retry is the general loop: an exception whose message contains
' the given phrase, or any exception when no phrase is given, leads to a jittered, growing sleep
' and another try, up to a cap; any other exception propagates at once. DeadlockRetry(Action)
' forwards to Retry with the phrase "deadlocked", while the generic overload keeps its own
' fixed-interval loop and returns the function's result.
Imports System.Threading

Public Module Retries
  Private ReadOnly Rnd As New Random
  ''' <summary>
  ''' Jitter: 1 - 0.1 * (1 + [0, 2)) puts the factor f in Retry in the range (0.7, 0.9] of the
  ''' nominal wait.
  ''' </summary>
  Private variability As Double = 0.1

  Public Sub DeadlockRetry(a As Action)
    Retry(a, "deadlocked")
  End Sub

  Public Sub Retry(a As Action,
                     Optional ignorePhrase As String = Nothing,
                     Optional retryInterval As Integer = 1000,
                     Optional maxTries As Integer = 5,
                     Optional decay As Double = 1.5)

    ' Thrown only if the loop never runs, that is when maxTries is zero or less.
    Dim lastError As New Exception("Never Executed")
    Dim tries = 0
    Dim success As Boolean = False

    While tries < maxTries And Not success
      tries += 1

      Try
        a.Invoke
        success = True

      Catch ex As Exception
        lastError = ex
        ' String.Contains is ordinal and case-sensitive, so the phrase must match the message
        ' exactly.
        If ignorePhrase Is Nothing OrElse ex.Message.Contains(ignorePhrase) Then
          Dim f As Double = 1 - variability * (1 + Rnd.NextDouble * 2)
          ' Example: retryInterval 1000, decay 1.5, third try, f 0.8 gives 1000 * 0.8 * 2.25 =
          ' 1800 ms; the sleep also follows the last failed attempt.
          Dim backoff As Double = decay ^ (tries - 1)
          Dim sleepTime As Integer = CInt(retryInterval * f * backoff)
          Threading.Thread.Sleep(sleepTime)
        Else
          ' A bare Throw keeps the original stack trace.
          Throw
        End If
      End Try
    End While
    ' Reached after maxTries retryable failures.
    If Not success Then Throw lastError
  End Sub


  ''' <summary>
  ''' Tries up to five times with a flat one-second sleep, retrying only "deadlocked" errors; other
  ''' errors and the fifth deadlock are rethrown.
  ''' </summary>
  Public Function DeadlockRetry(Of T)(f As Func(Of T))
    Dim MaxTries As Integer = 5
    Dim SleepTime As Integer = 1000
    Dim i As Integer = 0
    While i < MaxTries
      i += 1
      Try
        Return f.Invoke
      Catch ex As Exception
        If ex.Message.Contains("deadlocked") AndAlso i < MaxTries Then
          Thread.Sleep(SleepTime)
          Continue While
        End If
        Throw
      End Try
    End While
    ' Not reached: the fifth deadlock is rethrown.
    Return Nothing
  End Function

  ''' <summary>
  ''' Each call takes a number and schedules a check after the delay; only the check still holding
  ''' the latest number runs func. Example: three calls within 300 ms take 1, 2 and 3, and only the
  ''' third check finds last = 3, so func runs once on a pool thread.
  ''' </summary>
  Public Function Debounce(func As Action, Optional milliseconds As Integer = 300) As Action
    ' Each debounced action counts its own calls, so two of them never cancel each other.
    Dim last As Integer = 0
    Return Sub()
             Dim callNumber = Interlocked.Increment(last)
             Tasks.Task.Factory.StartNew(Sub(current)
                                           Dim endfunc = Sub(task As Tasks.Task)
                                                           If current = last Then
                                                             ' Resetting to 0 makes the next burst number from 1
                                                             ' again.
                                                             last = 0
                                                             func()
                                                           End If
                                                           task.Dispose()
                                                         End Sub
                                           Tasks.Task.Delay(milliseconds).ContinueWith(endfunc)
                                         End Sub, callNumber)
           End Sub
  End Function

End Module
