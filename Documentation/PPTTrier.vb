' Runs PowerPoint calls with retries so COM failures do not abort the caller at once. Each
' tryPPTFunction overload, tryPPTAction and tryGetApplication follows one pattern: invoke the
' delegate, and on a COM exception sleep sleepTime milliseconds and try again until the count runs
' out, then report the last exception and, if the caller allows it, ask the user whether to start
' another round. A disposed object ends the attempt immediately with a default result. When no
' round succeeds, ThrowIfCantAccessPPT decides between throwing OfficeException and returning a
' default, so callers must handle Nothing, False or an empty string.
Imports ModelMakerEngine
Imports NetOffice.PowerPointApi

Class PPTTrier
    ''' <summary>
    ''' Default retry count for overloads without one; with 5, a round makes up to six attempts
    ''' because looping continues while the failure count is at most 5, with 500 ms after each
    ''' failure, about three seconds per round.
    ''' </summary>
    Private Const maxTries As Integer = 5
    Private Const sleepTime As Integer = 500
    ''' <summary>
    ''' Shared switch read after every exhausted retry: True turns giving up into an OfficeException
    ''' wrapping the last COM exception, False into a default return value.
    ''' </summary>
    Public Shared Property ThrowIfCantAccessPPT As Boolean = False

    Public Shared Function tryPPTFunction(tFunc As Func(Of Object), askUserIfPPTBusy As Boolean) As Object
        Return tryPPTFunction(tFunc, maxTries, askUserIfPPTBusy)
    End Function

    ''' <summary>
    ''' Reports the last COM exception's message once per exhausted round.
    ''' </summary>
    Private Shared Sub alertToException(ex As Exception)
        Telemetry.SubmitIssue("Could not access PPT for some reason: " & ex.Message, Nothing)
    End Sub

    ''' <summary>
    ''' Object overload; a disposed object returns Nothing without retrying, and giving up also
    ''' returns Nothing unless ThrowIfCantAccessPPT is set.
    ''' </summary>
    Public Shared Function tryPPTFunction(tFunc As Func(Of Object), pTries As Integer, askUser As Boolean) As Object

        Dim txExcpt As System.Runtime.InteropServices.COMException = Nothing
        Dim i As Integer

        Do
            ' The counter restarts each time the user agrees to keep waiting, giving a full new
            ' round of attempts.
            i = 0
            Do
                Try
                    ' A successful call returns straight out of both loops.
                    Return tFunc.Invoke
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace, Nothing)
                    Return Nothing
                Catch ex As System.Runtime.InteropServices.COMException
                    txExcpt = ex
                    i += 1
                    ' The pause follows every failure, including the last one of a round.
                    Threading.Thread.Sleep(sleepTime)
                End Try
            Loop While i <= pTries
            If txExcpt IsNot Nothing Then alertToException(txExcpt)
        Loop While userWantsToKeepWaiting(askUser)

        If ThrowIfCantAccessPPT = True Then Throw New OfficeException(txExcpt, "PowerPoint is not responding")

        Return Nothing

    End Function

    ''' <summary>
    ''' Without permission to ask, this returns False so the outer loop ends after one round; an
    ''' error while showing the message box is reported and also counts as no.
    ''' </summary>
    Private Shared Function userWantsToKeepWaiting(askUser As Boolean) As Boolean
        If askUser = False Then Return False

        Try
            Telemetry.SubmitIssue("Waiting for PPT", Nothing)
            Dim out As Boolean = MsgBox("PPT is not responding. It may be busy, showing a dialog box, or waiting for input from you. Do you want Openbox to keep waiting for PPT to respond?", MsgBoxStyle.YesNo, "Openbox") = MsgBoxResult.Yes
            Telemetry.SubmitIssue("User ok to wait?" & out.ToString, Nothing)
            Return out
        Catch ex As Exception
            Telemetry.SubmitException(ex, Nothing)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Boolean overload: the nullable result is Nothing on a disposed object or on giving up, so
    ''' callers can tell a failure from a real False.
    ''' </summary>
    Public Shared Function tryPPTFunction(tFunc As Func(Of Boolean), pTries As Integer, askUser As Boolean) As Boolean?

        Dim txExcpt As System.Runtime.InteropServices.COMException = Nothing
        Dim i As Integer

        Do
            i = 0
            Do
                Try
                    Return tFunc.Invoke
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace, Nothing)
                    Return Nothing
                Catch ex As System.Runtime.InteropServices.COMException
                    txExcpt = ex
                    i += 1
                    Threading.Thread.Sleep(sleepTime)
                End Try
            Loop While i <= pTries
            If txExcpt IsNot Nothing Then alertToException(txExcpt)
        Loop While userWantsToKeepWaiting(askUser)

        If ThrowIfCantAccessPPT = True Then Throw New OfficeException(txExcpt, "PPT is not responding")

        Return Nothing


    End Function

    Public Shared Function tryPPTFunction(tFunc As Func(Of Boolean), askUserIfPPTBusy As Boolean) As Boolean?
        Return tryPPTFunction(tFunc, maxTries, askUserIfPPTBusy)
    End Function

    Public Shared Function tryPPTFunction(tFunc As Func(Of String), askUserIfPPTBusy As Boolean) As String
        Return tryPPTFunction(tFunc, maxTries, askUserIfPPTBusy)
    End Function

    ''' <summary>
    ''' String overload: a disposed object gives Nothing but giving up gives an empty string, so
    ''' callers should test with String.IsNullOrEmpty.
    ''' </summary>
    Public Shared Function tryPPTFunction(tFunc As Func(Of String), pTries As Integer, askUser As Boolean) As String
        Dim txExcpt As System.Runtime.InteropServices.COMException = Nothing
        Dim i As Integer
        Do
            i = 0
            Do
                Try
                    Return tFunc.Invoke
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace, Nothing)
                    Return Nothing
                Catch ex As System.Runtime.InteropServices.COMException
                    txExcpt = ex
                    i += 1
                    Threading.Thread.Sleep(sleepTime)
                End Try
            Loop While i <= pTries
            If txExcpt IsNot Nothing Then alertToException(txExcpt)
        Loop While userWantsToKeepWaiting(askUser)

        If ThrowIfCantAccessPPT = True Then Throw New OfficeException(txExcpt, "PPT is not responding")

        Return ""

    End Function

    Public Shared Function tryPPTFunction(tFunc As Func(Of Integer), askUserIfPPTBusy As Boolean) As Integer?
        Return tryPPTFunction(tFunc, maxTries, askUserIfPPTBusy)
    End Function

    ''' <summary>
    ''' Integer overload: Nothing, not zero, marks a disposed object or giving up.
    ''' </summary>
    Public Shared Function tryPPTFunction(tFunc As Func(Of Integer), pTries As Integer, askUser As Boolean) As Integer?
        Dim txExcpt As System.Runtime.InteropServices.COMException = Nothing
        Dim i As Integer

        Do
            i = 0
            Do
                Try
                    Return tFunc.Invoke
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace, Nothing)
                    Return Nothing
                Catch ex As System.Runtime.InteropServices.COMException
                    txExcpt = ex
                    i += 1
                    Threading.Thread.Sleep(sleepTime)
                End Try
            Loop While i <= pTries
            If txExcpt IsNot Nothing Then alertToException(txExcpt)
        Loop While userWantsToKeepWaiting(askUser)

        If ThrowIfCantAccessPPT = True Then Throw New OfficeException(txExcpt, "PPT is not responding")

        Return Nothing

    End Function

    Public Shared Function tryPPTAction(act As Action, askUserIfPPTBusy As Boolean) As Boolean
        Return tryPPTAction(act, maxTries, askUserIfPPTBusy)
    End Function

    ''' <summary>
    ''' Returns True only when the action completes; the maxTries parameter here hides the class
    ''' constant of the same name.
    ''' </summary>
    Public Shared Function tryPPTAction(act As Action, maxTries As Integer, askUser As Boolean) As Boolean

        Dim txExcpt As System.Runtime.InteropServices.COMException = Nothing
        Dim i As Integer

        Do
            i = 0
            Do
                Try
                    act.Invoke
                    Return True
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace, Nothing)
                    Return False
                Catch ex As NetOffice.Exceptions.PropertyGetCOMException
                    txExcpt = ex
                    i += 1
                    Threading.Thread.Sleep(sleepTime)
                Catch ex As System.Runtime.InteropServices.COMException
                    txExcpt = ex
                    i += 1
                    Threading.Thread.Sleep(sleepTime)
                End Try
            Loop While i <= maxTries

            ' This method reports both a generic message and the full exception, where the others
            ' report only the message.
            If txExcpt IsNot Nothing Then
                Telemetry.SubmitIssue("Could not access PPT for some reason", Nothing)
                Telemetry.SubmitException(txExcpt, Nothing)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        If ThrowIfCantAccessPPT = True Then Throw New OfficeException(txExcpt, "PPT is not responding")

        Return False

    End Function

    ''' <summary>
    ''' Reads the presentation's Application with the same retry rounds; Nothing means a disposed
    ''' presentation, or giving up while ThrowIfCantAccessPPT is False.
    ''' </summary>
    Public Shared Function tryGetApplication(pBook As Presentation, maxTries As Integer, askUser As Boolean) As Application
        Dim txExcpt As System.Runtime.InteropServices.COMException = Nothing
        Dim i As Integer

        Do
            i = 0
            Do
                Try
                    Return pBook.Application
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace, Nothing)
                    Return Nothing
                Catch ex As System.Runtime.InteropServices.COMException
                    txExcpt = ex
                    i += 1
                    Threading.Thread.Sleep(sleepTime)
                End Try
            Loop While i <= maxTries
            If txExcpt IsNot Nothing Then alertToException(txExcpt)
        Loop While userWantsToKeepWaiting(askUser)

        If ThrowIfCantAccessPPT = True Then Throw New OfficeException(txExcpt, "PPT is not responding")

        Return Nothing

    End Function


End Class
