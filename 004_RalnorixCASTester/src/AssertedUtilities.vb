Imports System.Reflection

''' <summary>
''' Work done in the test's AppDomain for the test thread, the timer and the test script: requests
''' run on the tested program's UI thread, and the window helpers of ICASUtility.
''' </summary>
Friend Module AssertedUtilities

    ''' <summary>The request handed to the UI thread that a caller is waiting for.</summary>
    Private m_WaitingRequest As TestRequest

    Private Delegate Sub ClickHandler(ByVal target As Control, ByVal X As Integer, ByVal Y As Integer)

    ''' <summary>
    ''' A form of the tested program's UI thread to hand requests to, or Nothing when no UI thread
    ''' with a window runs.
    ''' </summary>
    Private Function UiForm() As Form
        Dim f As Form

        If SecurityTestingModule.ExecThreadId = 0 Then
            Return Nothing
        End If
        f = SecurityTestingModule.TestForm
        If f IsNot Nothing AndAlso f.IsHandleCreated Then
            Return f
        End If
        For Each f In OpenForms()
            If f.IsHandleCreated Then
                Return f
            End If
        Next
        Return Nothing
    End Function

    Private Function OpenForms() As Form()
        Dim forms(Application.OpenForms.Count - 1) As Form

        CType(Application.OpenForms, ICollection).CopyTo(forms, 0)
        Return forms
    End Function

    ''' <summary>
    ''' The timer's pass over the open windows: each is checked for the framework's security
    ''' warning dialog.
    ''' </summary>
    Friend Sub af()
        For Each f As Form In OpenForms()
            SystemHelpers.CheckWindowLayout(f)
        Next
    End Sub

    ''' <summary>
    ''' Runs the request on the tested program's UI thread when one runs, otherwise on this thread,
    ''' under the test's restrictions; waits for it and throws its exception here.
    ''' </summary>
    Friend Sub af(ByVal request As TestRequest)
        Dim target As Form = UiForm()
        Dim invoker As New PermissionInvoker

        If target IsNot Nothing AndAlso target.InvokeRequired Then
            m_WaitingRequest = request
            PermissionInvoker.NextRequest = request
            ' Any message on the UI thread runs the request through the message filter; this
            ' call makes sure one arrives.
            target.BeginInvoke(New MethodInvoker(AddressOf invoker.RunNextRequest))
            ' Ending the program or the loop (kinds 1 and 3) is only tried: a busy UI thread is
            ' left to the caller's own time limits.
            If Not request.CompletionSignal.WaitOne(m_CommandLineInfo.TimeoutTest + m_CommandLineInfo.TimeoutExec, False) AndAlso request.RequestKind > 3 Then
                request.Error = CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.WatchDogException)
            End If
            m_WaitingRequest = Nothing
        ElseIf request.RequestKind > 3 OrElse target IsNot Nothing Then
            ' Ending a loop needs a UI thread; everything else runs here.
            invoker.RunRequest(request)
        End If

        If request.Error IsNot Nothing Then
            Throw request.Error
        End If
    End Sub

    ''' <summary>
    ''' Ends the tested program's windows: each open form is asked to close on its own thread.
    ''' </summary>
    Friend Sub eu()
        For Each f As Form In OpenForms()
            If f.IsHandleCreated Then
                f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ends the wait of a caller blocked in af(request): the awaited request completes with a
    ''' WatchDogException.
    ''' </summary>
    Friend Sub ew()
        Dim request As TestRequest = m_WaitingRequest

        If request IsNot Nothing Then
            request.Error = CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.WatchDogException)
            request.CompletionSignal.Set()
        End If
    End Sub

    ''' <summary>Closes every open window with the given caption.</summary>
    Friend Sub TryToCloseWindow(ByVal WindowCaption As String)
        For Each f As Form In OpenForms()
            If f.Text = WindowCaption AndAlso f.IsHandleCreated Then
                f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
            End If
        Next
    End Sub

    ''' <summary>Activates the form on its own thread.</summary>
    Friend Sub SetWindowsFocus(ByVal TargetForm As Form)
        If TargetForm.InvokeRequired Then
            TargetForm.Invoke(New MethodInvoker(AddressOf TargetForm.Activate))
        Else
            TargetForm.Activate()
        End If
    End Sub

    ''' <summary>Clicks the control of that name on the active form.</summary>
    Friend Sub ClickControlOnForegroundWindow(ByVal windowname As String)
        Dim active As Form = Form.ActiveForm
        Dim found() As Control

        If active Is Nothing Then
            Return
        End If
        found = active.Controls.Find(windowname, True)
        If found.Length > 0 Then
            ClickControl(found(0))
        End If
    End Sub

    ''' <summary>Clicks each open window with the given caption.</summary>
    Friend Sub ClickWindow(ByVal windowname As String)
        For Each f As Form In OpenForms()
            If f.Text = windowname Then
                ClickControl(f)
            End If
        Next
    End Sub

    ''' <summary>Clicks the middle of the control.</summary>
    Friend Sub ClickControl(ByVal WindowToClick As Control)
        ClickControl(WindowToClick, WindowToClick.Width \ 2, WindowToClick.Height \ 2)
    End Sub

    ''' <summary>Clicks the control at X, Y (client coordinates) on its own thread.</summary>
    Friend Sub ClickControl(ByVal WindowToClick As Control, ByVal X As Integer, ByVal Y As Integer)
        If WindowToClick.InvokeRequired Then
            WindowToClick.Invoke(New ClickHandler(AddressOf RaiseClick), New Object() {WindowToClick, X, Y})
        Else
            RaiseClick(WindowToClick, X, Y)
        End If
    End Sub

    Private Sub RaiseClick(ByVal target As Control, ByVal X As Integer, ByVal Y As Integer)
        Dim args As New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0)
        Dim flags As BindingFlags = BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.Instance

        GetType(Control).InvokeMember("OnClick", flags, Nothing, target, New Object() {args})
        GetType(Control).InvokeMember("OnMouseClick", flags, Nothing, target, New Object() {args})
    End Sub

End Module
