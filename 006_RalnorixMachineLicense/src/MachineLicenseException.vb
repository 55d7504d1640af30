Imports System.Resources

''' <summary>
''' Exception class for the machine licence library. Its messages, and the result descriptions
''' ClientLicense.GetResultDescription returns, come from the library's Errors resource.
''' </summary>
<Serializable(), DoNotObfuscate()> _
Public NotInheritable Class MachineLicenseException
    Inherits ApplicationException

    ''' <summary>
    ''' Each member's name is the key looked up in the Errors resource.
    ''' </summary>
    Public Enum MachineLicenseExceptionTypes
        AsyncInProgress
        NoApplication
        InvalidCharsInCustomData
        ResourceError
        NoServers
        InvalidDemoRequest
    End Enum

    Private Shared m_ResourceManager As ResourceManager

    ''' <summary>
    ''' A one-element array used only as the lock object for creating the ResourceManager.
    ''' </summary>
    Private Shared m_SyncRoot() As Integer = New Integer() {0}

    ''' <summary>
    ''' Creates the exception with an already localized message.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Creates the exception with an already localized message and the exception that caused it.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerexception As Exception)
        MyBase.New(message, innerexception)
    End Sub

    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes) As MachineLicenseException
        Return CreateException(ExceptionType, Nothing, Nothing)
    End Function

    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes, ByVal Parameters() As String) As MachineLicenseException
        Return CreateException(ExceptionType, Nothing, Parameters)
    End Function

    ''' <summary>
    ''' Looks up the message by the enum name and fills its {0} placeholders from Parameters.
    ''' </summary>
    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes, ByVal InnerException As Exception, ByVal Parameters() As String) As MachineLicenseException
        Dim message As String = GetLocalizedString(System.Enum.GetName(GetType(MachineLicenseExceptionTypes), ExceptionType))

        If Not (Parameters Is Nothing) Then
            Try
                message = String.Format(Globalization.CultureInfo.CurrentCulture, message, Parameters)
            Catch
            End Try
        End If

        If InnerException Is Nothing Then
            CreateException = New MachineLicenseException(message)
        Else
            CreateException = New MachineLicenseException(message, InnerException)
        End If
    End Function

    ''' <summary>
    ''' Returns the text stored under Name in the Errors resource, or Name itself when there is none.
    ''' </summary>
    Friend Shared Function GetLocalizedString(ByVal Name As String) As String
        GetLocalizedString = Name

        Try
            SyncLock m_SyncRoot
                If m_ResourceManager Is Nothing Then
                    m_ResourceManager = New ResourceManager(GetType(MachineLicenseException).Namespace & ".Errors", GetType(MachineLicenseException).Assembly)
                End If

                GetLocalizedString = m_ResourceManager.GetString(Name, Nothing)

                If GetLocalizedString Is Nothing Then GetLocalizedString = Name
            End SyncLock
        Catch
        End Try
    End Function

End Class
