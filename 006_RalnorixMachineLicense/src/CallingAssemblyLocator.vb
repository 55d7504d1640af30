Imports System.Reflection

''' <summary>
''' Walks the call stack to find the first assembly outside this library that called into it.
''' </summary>
Friend Class CallingAssemblyLocator

    'Returns the first non system assembly -- typically the user's assembly
    'It's not possible to perform a straight GetCallingAssembly because
    'the calling execution component in the non system assembly is always 
    'at the top of the stack. This would works in debug mode in this case
    'but not in release mode.
    '
    'We keep track of a system assembly in the stack. When we find that
    'change to a new assembly, the lower non system assembly is returned
    Friend Shared Function GetCallingAssembly() As System.Reflection.Assembly
        Dim sf As Diagnostics.StackFrame
        Dim sMySystemAsm As String
        Dim sAsm As String
        ' Frame 0 is this method and frame 1 is normally its caller inside this library, so the
        ' walk starts at frame 2.
        Dim n As Integer = 2 'No point in returning ourself
        If sMySystemAsm Is Nothing Then
            sMySystemAsm = System.Reflection.Assembly.GetExecutingAssembly.GetName().Name
        End If
        Do
            sf = New Diagnostics.StackFrame(n)
            ' Assemblies are compared by simple name only, so any assembly sharing this library's
            ' name is skipped.
            sAsm = sf.GetMethod().ReflectedType.Assembly.GetName().Name
            If sAsm <> sMySystemAsm Then
                Return sf.GetMethod().ReflectedType.Assembly
            End If
            n += 1
        Loop
    End Function

    Friend Shared Function GetCallingDirectory() As String
        Dim asm As System.Reflection.Assembly = GetCallingAssembly()
        Dim s As String

        ' The directory comes from the assembly's load location on disk.
        s = System.IO.Path.GetDirectoryName(asm.Location)
        Return s
    End Function

End Class
