Partial Public Class ReadMe

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New ReadMe)
    End Sub

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private Sub ReadMe_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim file As String
        Dim path As String
        file = "readme.rtf"
        Try
            path = Application.ExecutablePath
            ' Keeps the trailing backslash, so the file name appends directly.
            path = path.Substring(0, path.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
            ' Quotes keep a path with spaces as one file name.
            ' Mono does not hand a document on to the desktop's xdg-open: on Unix hosts it is started here.
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                System.Diagnostics.Process.Start("xdg-open", Chr(34) & path & file & Chr(34))
            Else
                System.Diagnostics.Process.Start(Chr(34) & path & file & Chr(34))
            End If
        Catch ex As Exception
        Finally
            Me.Enabled = True : Me.Close()
        End Try
    End Sub
End Class
