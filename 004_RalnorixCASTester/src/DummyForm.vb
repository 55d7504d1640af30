''' <summary>
''' Designer-only form with no control box and no minimize or maximize buttons.
''' </summary>
Public Class DummyForm

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

End Class
