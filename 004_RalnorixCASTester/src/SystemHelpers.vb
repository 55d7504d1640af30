' Holds process-wide helpers: a stack-trace scan that tells whether an exception passed through
' code outside the framework and the tester, a console control handler that turns Ctrl+C into a
' stop request through StopRequested, and a routine that recognises the framework's security
' warning dialog by its caption and controls and presses its middle button. The handler delegate
' is created once and held in a module field so it lives as long as the native registration.
Imports System.Text.RegularExpressions

Module SystemHelpers

    Private Declare Auto Function SetConsoleCtrlHandler Lib "kernel32" (ByVal handler As ConsoleCtrlHandler, ByVal add As Boolean) As Integer

    ''' <summary>
    ''' Returns True if the stack trace of the exception holds a frame
    ''' outside the framework and this tester.
    ''' </summary>
    Public Function HasUserStackFrame(ByVal ex As Exception) As Boolean
        Dim found As Boolean
        Dim line As String
        Dim regmatch As Match
        Dim lines() As String
        Dim namespaceName As String
        ' The Namespace group captures a System., Microsoft. or Ralnorix.CASTester. prefix right
        ' after "at ", and an empty group means the frame belongs to other code; for example "at
        ' MyLib.Foo.Bar()" matches with an empty group and the function returns True.
        Dim scrapedtokens As New Regex("at\s+(?<Namespace>(System\.)|(Microsoft\.)|(Ralnorix\.CASTester\.))?.*")
        Dim trimmed As String

        lines = ex.StackTrace.Split(New Char() {ControlChars.Lf})
        For Each line In lines
            If line.EndsWith(vbCr) Then
                line = line.Substring(0, line.Length - 1)
            End If
            trimmed = Trim(line)
            namespaceName = ""

            regmatch = scrapedtokens.Match(trimmed)
            If regmatch.Success Then
                namespaceName = regmatch.Groups("Namespace").Value
                If namespaceName = "" Then
                    found = True
                    Exit For
                End If
            End If

            ' Frames are listed from the throw point outward, so reaching the tester's own frames
            ' ends the scan; only frames called from the tester are considered.
            If namespaceName.StartsWith("Ralnorix.CASTester") Then
                Exit For
            End If
        Next

        Return found
    End Function

    ''' <summary>
    ''' Held for the whole process because native code keeps only a pointer to the delegate; without
    ''' this reference the delegate could be garbage collected while still registered.
    ''' </summary>
    Private m_ConsoleHandler As ConsoleCtrlHandler

    ''' <summary>
    ''' Registers ConsoleHandler for the console's control events; the delegate is kept in a field.
    ''' </summary>
    Friend Sub RegisterConsoleHandler()
        m_ConsoleHandler = AddressOf ConsoleHandler
        SetConsoleCtrlHandler(m_ConsoleHandler, True)
    End Sub

    Friend Sub CheckLastDllError(ByVal value As Boolean)
        Dim lastError, result As Integer
        If result = 0 Then
            lastError = Err.LastDllError
        End If
    End Sub

    Private Function ConsoleHandler(ByVal ctrlType As Integer) As Integer
        Select Case ctrlType
            ' VB cases do not fall through, so Ctrl+Break hits this empty case and returns 0,
            ' leaving the event to the next handler; only Ctrl+C sets StopRequested and returns 1
            ' to mark the event handled.
            Case ConsoleEvent.CtrlBreak
            Case ConsoleEvent.CtrlC
                StopRequested = True
                Return 1
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Looks for the framework's security warning dialog and clicks its middle button.
    ''' </summary>
    Public Sub CheckWindowLayout(ByVal target As Form)
        Dim buttonIndex As Integer
        Dim buttons() As Button
        Dim ctl As Control
        Dim counts() As Integer
        Dim typeIndex As Integer
        Dim typeNames() As String
        Dim pass As Integer
        Dim swap As Button

        ' The caption test is case-sensitive. A control outside the four expected types, or a
        ' label without PublicKeyToken in its text, means this is not the dialog, and the method
        ' returns.
        If InStr(target.Text, "Microsoft .NET", CompareMethod.Binary) > 0 Then
            typeNames = New String() {"PictureBox", "Label", "Button", "TextBox"}
            ReDim counts(3)
            ReDim buttons(2)

            For Each ctl In target.Controls
                typeIndex = Array.IndexOf(typeNames, ctl.GetType().Name)
                If typeIndex < 0 Then
                    Return
                End If
                If typeIndex = 1 AndAlso ctl.Text.IndexOf("PublicKeyToken") < 0 Then
                    Return
                End If
                If typeIndex = 2 Then
                    buttons(buttonIndex) = CType(ctl, Button)
                    buttonIndex = buttonIndex + 1
                End If
                counts(typeIndex) = counts(typeIndex) + 1
                Console.WriteLine(ctl.Text)
            Next

            ' The dialog must have exactly one picture box, one label, three buttons and one text
            ' box. Two passes of adjacent swaps order three buttons by Left: lefts 200, 20, 110
            ' become 20, 200, 110 and then 20, 110, 200, so buttons(1) is the middle one at 110.
            If counts(0) = 1 AndAlso counts(1) = 1 AndAlso counts(2) = 3 AndAlso counts(3) = 1 Then
                ' Sort the buttons from left to right
                For pass = 0 To 1
                    For buttonIndex = 0 To 1
                        If buttons(buttonIndex).Left > buttons(buttonIndex + 1).Left Then
                            swap = buttons(buttonIndex + 1)
                            buttons(buttonIndex + 1) = buttons(buttonIndex)
                            buttons(buttonIndex) = swap
                        End If
                    Next
                Next
                buttons(1).PerformClick()
                Console.WriteLine("Bad window found")
            End If
        End If
    End Sub

    Public Delegate Function ConsoleCtrlHandler(ByVal ctrlType As Integer) As Integer

    ''' <summary>
    ''' Values follow the Win32 console control event codes passed to the handler.
    ''' </summary>
    Friend Enum ConsoleEvent As Integer
        CtrlC = 0
        CtrlBreak = 1
        Close = 2
        Logoff = 5
        Shutdown = 6
    End Enum

End Module
