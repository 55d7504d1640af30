Imports System.Threading

''' <summary>
''' A unit of work handed to the test thread. RequestKind records which constructor filled it: 4 for
''' a test method or delegate, 6 for a delegate with arguments, 7 for a member invoked by name, 8
''' for a MethodInfo with arguments.
''' </summary>
Friend Class TestRequest
    Friend TargetAssembly As System.Reflection.Assembly
    Friend MethodName As String
    Friend RequestKind As Integer
    Friend DelegateTarget As SecurityTestingModule.TestAction
    Friend Method As System.Reflection.MethodInfo
    Friend State As Object
    Friend [Error] As Exception
    Friend Arguments() As Object
    Friend Handler As System.Delegate

    Friend Target As Object   ' Used for invoke members
    Friend Flags As System.Reflection.BindingFlags
    Friend InvokeMethod As System.Reflection.MethodInfo

    ''' <summary>
    ''' Each request gets its own event, created unset.
    ''' </summary>
    Friend CompletionSignal As ManualResetEvent

    Private Sub CreateEvents()
        CompletionSignal = New ManualResetEvent(False)
    End Sub

    Friend Sub New(ByVal kind As Integer)
        CreateEvents()
        RequestKind = kind
    End Sub

    Friend Sub New(ByVal action As SecurityTestingModule.TestAction, ByVal m As System.Reflection.MethodInfo, ByVal targetObject As Object)
        CreateEvents()
        DelegateTarget = action
        Method = m
        Target = targetObject
        RequestKind = 4
    End Sub

    Friend Sub New(ByVal m As System.Delegate, ByVal Args() As Object)
        CreateEvents()
        Handler = m
        Arguments = Args
        RequestKind = 6
    End Sub

    Friend Sub New(ByVal o As Object, ByVal name As String, ByVal bFlags As System.Reflection.BindingFlags, ByVal args() As Object)
        CreateEvents()
        Target = o
        Flags = bFlags
        MethodName = name
        Arguments = args
        RequestKind = 7
    End Sub

    ''' <summary>
    ''' A request on an assembly: 1 ends the tested program, 3 ends the test form's loop, 5 creates
    ''' the type named by typeName (the instance is returned in State).
    ''' </summary>
    Friend Sub New(ByVal a As System.Reflection.Assembly, ByVal typeName As String, ByVal kind As Integer)
        CreateEvents()
        TargetAssembly = a
        MethodName = typeName
        RequestKind = kind
    End Sub

    Friend Sub New(ByVal m As System.Reflection.MethodInfo, ByVal o As Object, ByVal args() As Object)
        CreateEvents()
        RequestKind = 8
        Arguments = args
        InvokeMethod = m
        Target = o
    End Sub

End Class

Partial Friend Class PermissionInvoker
    Implements System.Windows.Forms.IMessageFilter

#Region " Variables and exceptions "

    Public Const ApplyPermissionsMessage As Integer = 9

    ''' <summary>
    ''' A single pending slot, guarded by _requestQueue.SyncRoot. Reading NextRequest empties it.
    ''' </summary>
    Private Shared m_PendingRequest As TestRequest
    Private Shared m_QueueEmpty As Boolean

    ' Queue used to call methods on other threads safely
    Public Shared _requestQueue As New Queue

#End Region

#Region " Queue data "

    ' Get and set for the pending request.  Getting the request clears it.


    Public Shared Property NextRequest() As TestRequest
        Get
            ' This function must be thread safe
            SyncLock _requestQueue.SyncRoot
                Dim request As TestRequest = m_PendingRequest
                If m_PendingRequest Is Nothing Then
                    Return Nothing
                End If

                m_PendingRequest = Nothing
                Return request
            End SyncLock
        End Get
        Set(ByVal Value As TestRequest)

            ' This method is thread-safe

            SyncLock _requestQueue.SyncRoot
                ' While a request is pending, a new one is dropped, not queued.
                If m_PendingRequest Is Nothing Then m_PendingRequest = Value
            End SyncLock
        End Set
    End Property


#End Region

#Region " Request execution "

    Friend Sub ExecuteRequest(ByVal request As TestRequest)

        Try
            ' Deny and PermitOnly belong to this method's stack frame, so the invoked test runs
            ' under them and they end when this method returns.
            If SecurityTestingModule.Policy.UsePermitOnly Then
                SecurityTestingModule.Policy.ApplyPermission.PermitOnly()
            Else
                SecurityTestingModule.Policy.ApplyPermission.Deny()
            End If
        Catch
            ' A test whose restrictions cannot be applied must not run with full permissions.
            Throw
        End Try
        ' ** We do our work here:
        If request.DelegateTarget Is Nothing Then
            ' Target's method is invoked with no arguments. Its exceptions reach the caller
            ' wrapped in TargetInvocationException.
            request.Method.Invoke(request.Target, ArrayList.Repeat(Type.Missing, request.Method.GetParameters.Length).ToArray)
        Else
            request.DelegateTarget.DynamicInvoke(Nothing)
        End If

    End Sub

#End Region


End Class
