''' <summary>
''' Declares marker attributes with no behaviour of their own, each limited by AttributeUsage to
''' certain targets; one assembly-level attribute holds a namespace name and may be applied more
''' than once.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Field Or AttributeTargets.Method)> _
Friend Class ObfuscateAttribute
    Inherits Attribute
End Class

<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Method Or _
    AttributeTargets.Field Or AttributeTargets.Parameter)> _
Friend Class DoNotObfuscateAttribute
    Inherits Attribute
End Class

''' <summary>
''' Can be applied several times to the assembly, once for each namespace name.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)> _
Friend Class ObfuscateBlockAttribute
    Inherits Attribute
    ''' <summary>
    ''' Set only by the constructor and never read within this class.
    ''' </summary>
    Private _namespaceName As String
    Public Sub New(ByVal namespaceName As String)
        Me._namespaceName = namespaceName
    End Sub
End Class


''' <summary>
''' This is the only Public attribute here, so it is the only one visible outside the assembly.
''' </summary>
<AttributeUsage(AttributeTargets.Method)> _
Public Class DeferSecurityAttribute
    Inherits Attribute
End Class
