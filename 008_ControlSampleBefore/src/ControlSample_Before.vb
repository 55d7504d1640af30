''' <summary>
''' Renames the hosting form's window through the Win32 SetWindowText call. A click on the control
''' or on MainButton, or a call to Test, passes the stored caption to the parent form's handle.
''' NewName stores that caption, and Load resets it. Text reads and writes the button's label rather
''' than the control's own.
''' </summary>
Public Class ControlSample_Before
    Private Declare Auto Function SetWindowText Lib "user32" (ByVal hWnd As Int32, ByVal lpString As String) As Int32
    Public Sub Test(Optional ByVal SetName As Boolean = True)
        Dim e As New System.EventArgs
        If SetName = True Then NewName = "New caption for window"

        ' The handler ignores both arguments, so passing Nothing as sender is enough to trigger
        ' the rename.
        ControlSample_Before_Click(Nothing, e)

    End Sub
    Private Sub MainButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MainButton.Click
        ControlSample_Before_Click(sender, e)
    End Sub
    Dim winname As String
    Public WriteOnly Property NewName() As String
        Set(ByVal value As String)
            winname = value
        End Set
    End Property
    Private Sub ControlSample_Before_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any caption set through NewName before the control loads is overwritten here.
        winname = "nothing"
    End Sub
    Public Overrides Property Text() As String
        Get
            Return MainButton.Text
        End Get
        Set(ByVal Value As String)
            MainButton.Text = Value
        End Set
    End Property
    Private Sub ControlSample_Before_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        Dim change As Int32
        change = SetWindowText(Me.ParentForm.Handle.ToInt32, winname)
        Console.WriteLine("click")
    End Sub
End Class
