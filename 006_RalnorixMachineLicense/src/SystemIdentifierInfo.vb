''' <summary>
''' Holds one identifier name/value pair, either flattened from this machine's identifiers or read
''' from a certificate.
''' </summary>
Public Class SystemIdentifierInfo
    Private mName As String
    Private mVal As String

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return mVal
        End Get
        Set(ByVal Value As String)
            mVal = Value
        End Set
    End Property

    Public Sub New(ByVal siName As String, ByVal siValue As String)
        Name = siName
        Value = siValue
    End Sub

    ''' <summary>
    ''' True only when both Name and Value compare equal as VB strings; otherwise it falls through
    ''' to False. It overloads Equals without overriding Object.Equals.
    ''' </summary>
    Public Overloads Function Equals(ByVal OtherIdentifier As SystemIdentifierInfo) As Boolean
        If Name = OtherIdentifier.Name AndAlso _
           Value = OtherIdentifier.Value Then Return True
    End Function
End Class
