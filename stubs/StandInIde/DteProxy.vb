' Stand-in for Visual Studio's automation objects (EnvDTE, and Office's CommandBars as the IDE
' hands them out): a RealProxy that makes a plain object of the stand-in IDE (Ide.vb) appear as
' the real interface, so the add-ins run their EnvDTE calls unchanged.
Option Strict On

Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

''' <summary>
''' Shows a target object as an interface: a call runs the target's public member of the same
''' name (the property X for get_X and set_X); add_X and remove_X keep the handlers of event X,
''' which Raise calls. A member the target lacks throws NotImplementedException.
''' </summary>
Public Class DteProxy
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private ReadOnly m_Target As Object
    Private ReadOnly m_Handlers As New Dictionary(Of String, [Delegate])

    ''' <summary>
    ''' A proxy showing target as interfaceType.
    ''' </summary>
    Public Sub New(ByVal interfaceType As Type, ByVal target As Object)
        MyBase.New(interfaceType)
        m_Target = target
    End Sub

    ''' <summary>
    ''' The interface T over target.
    ''' </summary>
    Public Shared Function Wrap(Of T)(ByVal target As Object) As T
        Return DirectCast(New DteProxy(GetType(T), target).GetTransparentProxy(), T)
    End Function

    ''' <summary>
    ''' The stand-in object behind an interface that Wrap made.
    ''' </summary>
    Public Shared Function TargetOf(ByVal proxy As Object) As Object
        Return DirectCast(RemotingServices.GetRealProxy(proxy), DteProxy).m_Target
    End Function

    ''' <summary>
    ''' The real proxy behind an interface that Wrap made, to raise its events.
    ''' </summary>
    Public Shared Function ProxyOf(ByVal proxy As Object) As DteProxy
        Return DirectCast(RemotingServices.GetRealProxy(proxy), DteProxy)
    End Function

    ''' <summary>
    ''' Calls the handlers attached to eventName, in the order they were attached.
    ''' </summary>
    Public Sub Raise(ByVal eventName As String, ByVal ParamArray args() As Object)
        Dim handler As [Delegate] = Nothing
        If m_Handlers.TryGetValue(eventName, handler) AndAlso handler IsNot Nothing Then handler.DynamicInvoke(args)
    End Sub

    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        Dim methodCall As IMethodCallMessage = DirectCast(msg, IMethodCallMessage)
        Dim name As String = methodCall.MethodName
        Dim args() As Object = methodCall.Args
        Try
            Dim result As Object = Nothing
            If name.StartsWith("add_") Then
                m_Handlers(name.Substring(4)) = [Delegate].Combine(HandlerOf(name.Substring(4)), DirectCast(args(0), [Delegate]))
            ElseIf name.StartsWith("remove_") Then
                m_Handlers(name.Substring(7)) = [Delegate].Remove(HandlerOf(name.Substring(7)), DirectCast(args(0), [Delegate]))
            ElseIf methodCall.MethodBase.DeclaringType Is GetType(Object) Then
                result = methodCall.MethodBase.Invoke(m_Target, args)
            Else
                result = TargetMethod(name, args.Length, methodCall.MethodBase).Invoke(m_Target, args)
            End If
            Return New ReturnMessage(result, args, args.Length, methodCall.LogicalCallContext, methodCall)
        Catch ex As TargetInvocationException
            Return New ReturnMessage(ex.InnerException, methodCall)
        Catch ex As Exception
            Return New ReturnMessage(ex, methodCall)
        End Try
    End Function

    Private Function HandlerOf(ByVal eventName As String) As [Delegate]
        Dim handler As [Delegate] = Nothing
        m_Handlers.TryGetValue(eventName, handler)
        Return handler
    End Function

    Private Function TargetMethod(ByVal name As String, ByVal argCount As Integer, ByVal called As MethodBase) As MethodInfo
        Dim targetType As Type = m_Target.GetType()
        For Each method As MethodInfo In targetType.GetMethods()
            If method.Name = name AndAlso method.GetParameters().Length = argCount Then Return method
        Next
        If name.StartsWith("get_") OrElse name.StartsWith("set_") Then
            Dim prop As PropertyInfo = targetType.GetProperty(name.Substring(4))
            If prop IsNot Nothing Then
                Dim accessor As MethodInfo = If(name.StartsWith("get_"), prop.GetGetMethod(), prop.GetSetMethod())
                If accessor IsNot Nothing Then Return accessor
            End If
        End If
        Throw New NotImplementedException(called.DeclaringType.Name & "." & name & " is not part of the stand-in IDE.")
    End Function

    Public Property TypeName() As String Implements IRemotingTypeInfo.TypeName
        Get
            Return GetProxiedType().FullName
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return fromType.IsAssignableFrom(GetProxiedType())
    End Function

End Class
