''' <summary>
''' Runs AbortForm on its own thread so the caller is not blocked by the form's message loop.
''' </summary>
Public Class AbortFormClass
    ' Class to launch the form asynchronously and return immediately.
    Private Shared abortformthread As Threading.Thread
    Private Shared afm As AbortForm

    Public Shared Sub ShowIt()
        ' Create the thread object, passing the address of a
        ' procedure on which to invoke a new thread.
        If abortformthread Is Nothing Then
            abortformthread = New Threading.Thread(AddressOf FormThreadProc)
            ' Windows Forms needs a single-threaded apartment.
            abortformthread.ApartmentState = Threading.ApartmentState.STA
            abortformthread.Start()
        End If
    End Sub

    Public Shared Sub KillIt()
        If Not afm Is Nothing Then
            ' The form belongs to its own thread, so it is closed there.
            afm.Invoke(New MethodInvoker(AddressOf afm.Close))
        End If
    End Sub

    Public Shared Sub FormThreadProc()
        ' This procedure is invoked on a new thread when you 
        ' call the Start method of the Thread class. It is 
        ' passed to the Thread constructor by using the 
        ' AddressOf operator.
        afm = New AbortForm
        Application.Run(afm)
        ' We won't get here until the form is closed
        afm = Nothing
        ' Clearing the thread lets a later ShowIt start a new form.
        abortformthread = Nothing
    End Sub
End Class
