''' <summary>
''' Shown by AbortFormClass while the tests run: its Abort button stops the run after the current
''' test and closes the form.
''' </summary>
Public Class AbortForm

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        StopRequested = True
        Me.Close()
    End Sub

End Class
