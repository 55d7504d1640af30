''' <summary>
''' Marker only, with no data; it applies to classes, methods and fields.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method Or AttributeTargets.Field)> _
Friend Class ObfuscateAttribute
    Inherits Attribute
    'Default mode to obfuscate as much as possible

End Class

<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Method Or AttributeTargets.Field Or AttributeTargets.Parameter)> _
Friend Class DoNotObfuscateAttribute
    Inherits Attribute
    'Mark a specific item not to be renamed

End Class

''' <summary>
''' Applied at assembly level, and may appear several times, each with its own mode string.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)> _
Friend Class ObfuscateBlockAttribute
    Inherits Attribute

    Private m_sMode As String

    Public Sub New(ByVal sMode As String)
        m_sMode = sMode
    End Sub
End Class
