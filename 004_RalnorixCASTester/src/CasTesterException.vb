' Defines the program's application exception, whose message text comes from an embedded Errors
' resource looked up by key. Internal code calls a CreateException overload with a
' CasTestExceptionTypes value. The value's name becomes the resource key, the text is optionally
' formatted with string parameters, any inner exception is attached, and the type is stored for
' callers to read through ExceptionType. GetLocalizedString keeps one shared ResourceManager,
' built on first use under a lock, and falls back to the key itself whenever lookup fails.
Imports System.Resources

''' ----------------------------------------------------------------------------
''' <Attribute>DoNotObfuscate</Attribute>
''' <summary>
''' Exception class for the Code Access Security Tester.  Includes method on generating
''' specific errors.
''' </summary>
''' <remarks>
''' Note all error messages, other than the first, should include actions that can be taken to
''' resolve the issue cited in the message.
''' </remarks>
''' ----------------------------------------------------------------------------
<Serializable(), DoNotObfuscate()> _
Public NotInheritable Class CasTesterException
    Inherits ApplicationException

    ''' <summary>
    ''' Each member's name is the resource key for its message, so renaming a member needs a
    ''' matching entry in the Errors resource.
    ''' </summary>
    Public Enum CasTestExceptionTypes
        Undefined
        NoCompiler
        NoTempFile
        CompilerError
        NoTestAssembly
        MissingTestAssem
        NoScriptFile
        InvalidCommandLineParam
        InvalidDenyPermissions
        InvalidDenyPermissionType
        InvalidApplyPermissionSets
        InvalidApplyPermissionSetType
        InvalidTestScriptParameters
        NoTestScriptObject
        NoCASSettings
        InvalidTestDescriptions
        InvalidSingleTest
        NoEverythingPermission
        InvalidTimeoutParameterValue
        WatchDogException
        AltXSLMissing2
        NoTestScript
        MissingMethod
        BetaExpired
        BadICasUtility
    End Enum

    Private Shared m_ResourceManager As ResourceManager

    ''' <summary>
    ''' A one-element array serves only as the lock target guarding creation and use of
    ''' m_ResourceManager.
    ''' </summary>
    Private Shared m_SyncRoot() As Integer = New Integer() {0}

    ''' <summary>
    ''' Stays at Undefined when an instance is built through the public constructors; only
    ''' CreateException sets it.
    ''' </summary>
    Private m_ExceptionType As CasTestExceptionTypes

    Public ReadOnly Property ExceptionType() As CasTestExceptionTypes
        Get
            Return m_ExceptionType
        End Get
    End Property

    Public Sub New(ByVal message As String)
        ' message is first tried as a resource key. Text with no matching entry passes through
        ' unchanged, including text that CreateException has already localized.
        MyBase.New(GetLocalizedString(message))
    End Sub

    Public Sub New(ByVal message As String, ByVal innerexception As Exception)
        MyBase.New(GetLocalizedString(message), innerexception)
    End Sub


    Public Sub New()
        MyBase.New(GetLocalizedString("Undefined"))

    End Sub

    ''' <summary>
    ''' m_ExceptionType is not part of the serialized data, so a deserialized instance reports
    ''' Undefined.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

#Region " CasTesterException factory "

    Friend Shared Function CreateException(ByVal ExceptionType As CasTestExceptionTypes) As CasTesterException
        CreateException = CreateException(ExceptionType, Nothing, Nothing)
        CreateException.m_ExceptionType = ExceptionType
    End Function

    Friend Shared Function CreateException(ByVal ExceptionType As CasTestExceptionTypes, ByVal Parameters() As String) As CasTesterException
        CreateException = CreateException(ExceptionType, Nothing, Parameters)
        CreateException.m_ExceptionType = ExceptionType
    End Function

    Friend Shared Function CreateException(ByVal ExceptionType As CasTestExceptionTypes, ByVal InnerException As Exception, ByVal Parameters() As String) As CasTesterException
        Dim key As String
        Dim messageText As String

        ' For example, NoTempFile gives the key "NoTempFile". When GetLocalizedString hands the
        ' key back unchanged, no resource entry exists and the generic text is used instead.
        key = System.Enum.GetName(GetType(CasTestExceptionTypes), ExceptionType)
        messageText = GetLocalizedString(key)
        If (key = messageText) Then
            messageText = "Undefined error"
        End If

        ' Parameters fill placeholders such as {0}. If formatting throws, for instance with fewer
        ' parameters than placeholders, the unformatted text is kept.
        If Not (Parameters Is Nothing) Then
            Try
                messageText = String.Format(Globalization.CultureInfo.CurrentCulture, messageText, Parameters)
            Catch
            End Try
        End If

        If InnerException Is Nothing Then
            CreateException = New CasTesterException(messageText)
        Else
            CreateException = New CasTesterException(messageText, InnerException)
        End If

        CreateException.m_ExceptionType = ExceptionType

    End Function

    ''' <summary>
    ''' Returns the resource text for ExceptionName in the current UI culture. It returns
    ''' ExceptionName itself when the entry is missing or any step throws.
    ''' </summary>
    Friend Shared Function GetLocalizedString(ByVal ExceptionName As String) As String

        GetLocalizedString = ExceptionName

        Try
            Dim ResourceFileName As String

            ' The lock covers both lazy creation and lookup, so concurrent first calls build a
            ' single manager.
            SyncLock m_SyncRoot
                If m_ResourceManager Is Nothing Then
                    ResourceFileName = GetType(CasTesterException).Namespace & ".Errors"
                    m_ResourceManager = New ResourceManager(ResourceFileName, GetType(CasTesterException).Assembly)
                End If

                GetLocalizedString = m_ResourceManager.GetString(ExceptionName, Nothing)

                If GetLocalizedString Is Nothing Then GetLocalizedString = ExceptionName
            End SyncLock

        Catch
        End Try

    End Function

#End Region

End Class
