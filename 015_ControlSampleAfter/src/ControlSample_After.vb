Public Class ControlSample_After

    Inherits System.Windows.Forms.UserControl
    Dim winname As String

    Private Declare Auto Function SetWindowText Lib "user32" (ByVal hWnd As Integer, ByVal lpString As String) As Integer

    ''' <summary>
    ''' With SetName False, the caption last given to NewName is used, or an empty one after Load.
    ''' </summary>
    Public Sub Test(Optional ByVal SetName As Boolean = True)
        Dim e As New EventArgs
        If SetName Then
            NewName = "New caption for window"
        End If
        ' Goes through the same handler as a real click, with Nothing as sender.
        ControlSample_After_Click(Nothing, e)
    End Sub

    Private Sub MainButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MainButton.Click
        ControlSample_After_Click(sender, e)
    End Sub
    Public WriteOnly Property NewName() As String
        Set(ByVal Value As String)
            winname = Value
        End Set
    End Property
    ''' <summary>
    ''' Load clears the stored caption, so a NewName set before the control loads is lost.
    ''' </summary>
    Private Sub ControlSample_After_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        winname = ""
    End Sub

    'This is a little confusing at first. The WinForms UC has text property already, so
    ' should you inherit from something other then UserControl (CheckBox for instance)
    ' you get back the text property of the inherited type. Sadly there isn't an
    ' easy way to cancel this behaviour so you are just left with overwriting it
    Public Overrides Property Text() As String
        Get
            'pass the text to the button as there isn't a label for this control
            Return MainButton.Text
        End Get
        Set(ByVal Value As String)
            MainButton.Text = Value
        End Set
    End Property

    Private Sub ControlSample_After_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        Dim result As Integer

        'First a print statment to show you when the control within this assembly should
        ' be called
        Console.WriteLine("click")

        ' Only an exception from the call reaches the fallback below; a call that returns without
        ' throwing leaves the form's Text property untouched.
        Try
            'call API to change the parent window / form caption
            result = SetWindowText(Me.ParentForm.Handle.ToInt32, winname)
        Catch
            'this code will only execute if the call to SetWindowText throws
            Me.ParentForm.Text = winname
        End Try

    End Sub
End Class
