Imports System.Reflection

Partial Friend Class PermissionInvoker

    ''' <summary>
    ''' Runs the pending request, if any, on the thread whose message loop this filter is attached
    ''' to. The message itself is always passed on.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        RunNextRequest()
        Return False
    End Function

    ''' <summary>
    ''' Takes the pending request (NextRequest) and runs it.
    ''' </summary>
    Friend Sub RunNextRequest()
        Dim request As TestRequest = NextRequest

        If request IsNot Nothing Then
            RunRequest(request)
        End If
    End Sub

    ''' <summary>
    ''' Runs a request under the test's restrictions, stores its exception in Error and signals
    ''' CompletionSignal.
    ''' </summary>
    Friend Sub RunRequest(ByVal request As TestRequest)
        Try
            Select Case request.RequestKind
                Case 1
                    Application.Exit()
                Case 3
                    Application.ExitThread()
                Case 4
                    ExecuteRequest(request)
                Case Else
                    ' A deferred-security test method (kind 8) keeps the permissions in force.
                    If Not (request.RequestKind = 8 AndAlso SecurityTestingModule.KeepPermissions) Then
                        If SecurityTestingModule.Policy.UsePermitOnly Then
                            SecurityTestingModule.Policy.ApplyPermission.PermitOnly()
                        Else
                            SecurityTestingModule.Policy.ApplyPermission.Deny()
                        End If
                    End If

                    Select Case request.RequestKind
                        Case 5
                            request.State = request.TargetAssembly.CreateInstance(request.MethodName)
                        Case 7
                            request.Target.GetType().InvokeMember(request.MethodName, request.Flags, Nothing, request.Target, request.Arguments)
                        Case 8
                            request.InvokeMethod.Invoke(request.Target, request.Arguments)
                    End Select
            End Select
        Catch ex As Exception
            request.Error = ex
        Finally
            request.CompletionSignal.Set()
        End Try
    End Sub

End Class
