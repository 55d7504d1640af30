Public Class ControlSample_Before
    Inherits System.Windows.Forms.UserControl

    'This code would never appear because it would be the app that calls SetWindowText...but this is the userControl
    Private Declare Auto Function SetWindowText Lib "user32" (ByVal hWnd As Integer, _
     ByVal lpString As String) As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'The test sub raises the button's click event so the event is fired for automated testing
    'All User Controls SHOULD have a test sub
    Public Sub Test(Optional ByVal SetName As Boolean = True)
        Dim e As New System.EventArgs
        If SetName Then
            NewName = "New caption for window"
        End If
        ' The sender is passed as Nothing because the handler never reads it.
        ControlSample_Before_Click(Nothing, e)
    End Sub

    Private Sub MainButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MainButton.Click
        ' The button fills the control, so clicks land on it rather than the control; forward them
        ' to the same handler.
        Call ControlSample_Before_Click(sender, e)
    End Sub

    'This code would never appear because it would be the app that called a handler method and then set NewName
    Dim winname As String
    Public WriteOnly Property NewName() As String
        Set(ByVal val As String)
            winname = val
        End Set
    End Property
    Private Sub ControlSample_Before_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs on Load, so a NewName set before the control loads is replaced with "nothing";
        ' before Load, winname is Nothing.
        winname = "nothing"
    End Sub

    'Displayed text must be able to be set and obtained from code for automated testing
    Public Overrides Property Text() As String
        Get
            ' Text reads and writes the button's label, not the control's own text.
            Return MainButton.Text
        End Get
        Set(ByVal Value As String)
            MainButton.Text = Value
        End Set
    End Property
    Private Sub ControlSample_Before_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Click
        'This code would never appear because it would be the method in app that is responsible, not the usercontrol
        Dim theret As Integer
        ' The control must be hosted on a form, because Me.ParentForm is Nothing otherwise.
        theret = SetWindowText(Me.ParentForm.Handle.ToInt32, winname)
        System.Console.WriteLine("click")

    End Sub
End Class
