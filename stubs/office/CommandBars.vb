' Stand-in for the Office shared library's Microsoft.Office.Core.CommandBars (office.dll), which
' no package registry serves: only what the add-ins (001, 007) call, the collection of the IDE's
' command bars looked up by name. The stand-in IDE (stubs/StandInIde) supplies the objects.
Option Strict On

Namespace Microsoft.Office.Core

    ''' <summary>
    ''' The host's command bars (menus and toolbars), looked up by name, e.g. "Tools".
    ''' </summary>
    Public Interface CommandBars
        ''' <summary>The command bar with this name; an unknown name throws ArgumentException.</summary>
        Default ReadOnly Property Item(ByVal Index As Object) As CommandBar
    End Interface

    ''' <summary>
    ''' One menu or toolbar: what EnvDTE's Command.AddControl places a command's control on.
    ''' </summary>
    Public Interface CommandBar
    End Interface

End Namespace
