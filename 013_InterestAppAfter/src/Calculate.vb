''' <summary>
''' Computes a fixed monthly loan payment from the principal, annual percentage rate and term typed
''' into the form, shows that payment and the total, and draws a bar chart of the falling principal
''' balance. The calculate button handler stores its inputs and results in form fields and then
''' calls Amortize, which reads those fields, so the handler's assignments must come first. Amortize
''' fills a collection with one AmortizationMonth record per month and averages groups of records
''' into twenty bars. The internet button and the load handler try to download a rate, and on any
''' failure they disable that button and show a prompt.
''' </summary>
Public Class AmortizationMonth
    Public Number As Integer
    Public BalanceOfPrincipal As Double
End Class

Partial Public Class Calculate
    Inherits System.Windows.Forms.Form

    ' The number of bars in the PictureBox object.
    Const NumBars As Integer = 20
    Dim Principal As Double = 0.0
    Dim Interest As Double
    Dim LoanYears As Double
    Dim MonthlyInterest As Double
    Dim NumberMonths As Double
    Dim MonthlyPayment As Double
    Dim tmp As Double
    ''' <summary>
    ''' Amortize replaces this on each call with AmortizationMonth records; as a Visual Basic
    ''' Collection it is indexed from 1.
    ''' </summary>
    Dim AmortizationTable As New Collection()

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New Calculate())
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private Sub ButtonCalculate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCalculate.Click
        Principal = System.Convert.ToDouble(TextPrincipal.Text)
        Interest = System.Convert.ToDouble(TextInterest.Text)
        LoanYears = System.Convert.ToDouble(ComboYears.Text)
        NumberMonths = LoanYears * 12
        ' Turns an annual percentage into a monthly fraction: 6 becomes 6 / 1200 = 0.005.
        MonthlyInterest = Interest / 1200
        ' Annuity formula: 100000 at 6% over 30 years gives MonthlyInterest 0.005, tmp about 0.166
        ' and a payment of about 599.55. A rate of 0 makes this 0/0, so the principal is then
        ' simply spread over the months.
        tmp = (1 + MonthlyInterest) ^ -NumberMonths
        MonthlyPayment = Principal * (MonthlyInterest / (1 - tmp))
        If MonthlyInterest = 0 Then MonthlyPayment = Principal / NumberMonths
        TextOutput.Text = "You will pay " & _
            Format(MonthlyPayment, "C") & " each month for " & NumberMonths & " months."
        TextOutput.Text = TextOutput.Text + vbCrLf + "Total payment is " + _
            Format(MonthlyPayment * NumberMonths, "C") + "."

        Amortize()

    End Sub

    Private Sub Amortize()
        ' Simulate monthly interest and principal payments
        Dim i, j As Integer
        Dim monthlyPrincipal As Double = 0.0
        Dim currentPrincipal As Double = 0.0
        Dim newPrincipal As Double = 0.0
        Dim monthlyInterestAmount As Double = 0.0
        Dim pen As New Pen(Color.Black)
        Dim pt As New Point
        Dim stringText As String
        Dim amortizerecord As AmortizationMonth

        Const barwidth As Integer = 12
        Const barspace As Integer = 1
        Const ybarspace As Integer = 21

        pt.X = 44
        pt.Y = 92
        Dim height As Integer = PictureBox1.Height - pt.Y
        ' The y-axis is 84 pixels tall, so its top is at y 8, and a balance equal to the full
        ' principal maps to a bar of that height.
        Dim yheight As Integer = 84
        Dim width As Integer = 260

        AmortizationTable = New Collection()

        ' Get graphics object: it draws on an image that the picture box keeps and repaints.
        PictureBox1.Image = New Bitmap(PictureBox1.Width, PictureBox1.Height)
        Dim g As Graphics = Graphics.FromImage(PictureBox1.Image)
        g.Clear(Color.LightGray)
        ' Draw y and x axes.
        g.DrawLine(pen, pt.X, pt.Y, pt.X, pt.Y - yheight)
        g.DrawLine(pen, pt.X, pt.Y, (pt.X + width), pt.Y)

        ' Prepare font.
        Dim font As New Font(FontFamily.GenericSansSerif, 12, _
                    FontStyle.Regular, GraphicsUnit.Pixel)

        ' Write y-axis labels.
        If Principal < 1000 Then
            ' The label at the top of the axis is the full principal, shortened to thousands or
            ' millions: 250000 gives $250k and 2500000 gives $2.5m.
            stringText = "$" + System.Convert.ToInt32(Principal).ToString
        ElseIf Principal < 1000000 Then
            stringText = "$" + System.Convert.ToInt32(Principal / 1000).ToString + "k"
        Else
            stringText = "$" + Format(Principal / 1000000, "###.#") + "m"
        End If
        g.DrawString(stringText, font, Brushes.Blue, 1, 2)

        ' Reuses this variable to hold half the principal, which labels the middle of the axis at
        ' y 41.
        monthlyInterestAmount = Principal / 2
        If monthlyInterestAmount < 1000 Then
            stringText = "$" + System.Convert.ToInt32(monthlyInterestAmount).ToString
        ElseIf monthlyInterestAmount < 1000000 Then
            stringText = "$" + System.Convert.ToInt32(monthlyInterestAmount / 1000).ToString + "k"
        Else
            stringText = "$" + Format(monthlyInterestAmount / 1000000, "###.#") + "m"
        End If
        g.DrawString(stringText, font, Brushes.Blue, 1, 41)

        g.DrawString("$0", font, Brushes.Blue, 1, 79)
        g.DrawString("Month", font, Brushes.DarkGreen, 1, 93)

        Dim n As Integer
        ' Draws five ticks 21 pixels apart, from y 92 up to y 8, so they line up with the top,
        ' middle and zero labels.
        For n = 0 To 4
            g.DrawLine(New Pen(Color.Black), pt.X - 2, pt.Y - (n * ybarspace), pt.X, pt.Y - (n * ybarspace))
        Next
        ' Write x-axis labels.
        Dim m As Integer
        ' Draw tick marks.
        For m = 0 To NumBars - 1
            ' Each bar slot is 13 pixels wide (a 12-pixel bar plus 1 pixel of spacing), so twenty
            ' slots span the 260-pixel x-axis.
            g.DrawLine(New Pen(Color.Black), pt.X + (m * (barwidth + barspace)), pt.Y, pt.X + (m * (barwidth + barspace)), pt.Y + 2)
        Next
        For m = 0 To NumBars - 1 Step 2
            ' Labels every second slot with the month where it starts: for 360 months, slot 2
            ' shows 360 * 2 / 20 = 36.
            g.DrawString(System.Convert.ToInt32(NumberMonths * (m / NumBars)).ToString, font, Brushes.DarkGreen, pt.X + (m * (barwidth + barspace)) - 3, 93)
        Next

        ' Create amortization table
        currentPrincipal = Principal
        ' Each month charges interest on the running balance and takes the rest of the payment off
        ' it, storing the balance rounded to whole dollars. With 100000 at 6% and 599.55, month 1
        ' has 500 interest and leaves 99900.45, stored as 99900.
        For i = 1 To CInt(NumberMonths) + 1
            monthlyInterestAmount = currentPrincipal * MonthlyInterest
            monthlyPrincipal = MonthlyPayment - monthlyInterestAmount
            newPrincipal = currentPrincipal - monthlyPrincipal
            amortizerecord = New AmortizationMonth()
            amortizerecord.Number = i
            amortizerecord.BalanceOfPrincipal = System.Convert.ToInt32(newPrincipal)
            AmortizationTable.Add(amortizerecord)
            amortizerecord = Nothing
            currentPrincipal = newPrincipal
        Next

        ' Draw the bars.
        Dim sum As Double
        Dim count As Integer
        Dim avg As Double
        Dim barheight As Integer
        For m = 0 To NumBars - 1
            sum = 0.0
            count = 0
            ' Each bar covers one twentieth of the months, and the +1 below maps to the
            ' collection's 1-based index. For 360 months, bar 0 reads items 1 to 19 and bar 1
            ' reads items 19 to 37, so neighbouring bars share a boundary month.
            For i = m / NumBars * NumberMonths To (m + 1) / NumBars * NumberMonths
                sum = sum + CType(AmortizationTable(i + 1), AmortizationMonth).BalanceOfPrincipal
                count = count + 1
            Next
            avg = (sum / count)
            ' Scales the average balance against the principal: an average of 50000 on 100000
            ' gives 0.5 * 84 = 42 pixels, drawn upward from the x-axis.
            barheight = avg / Principal * yheight
            Debug.WriteLine(barheight.ToString)
            g.FillRectangle(New SolidBrush(Color.Red), pt.X + 1 + (barwidth + barspace) * m, pt.Y - barheight, barwidth - 2, barheight)
        Next
        ' The bitmap itself stays on the picture box, which repaints it; only the drawing objects
        ' are released.
        font.Dispose()
        pen.Dispose()
        g.Dispose()

    End Sub


    Private Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint

        If Principal <> 0.0 Then
        End If

    End Sub

    Private Sub ButtonInternet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInternet.Click
        Try
            Dim request As System.Net.WebClient = New System.Net.WebClient()
            Dim myStream As System.IO.Stream = request.OpenRead("http://www.rates-server.example/currentInterest.txt")
            Dim rdr As New System.IO.StreamReader(myStream)

            ' The downloaded text goes unchanged into the interest box, where the next calculation
            ' parses it.
            TextInterest.Text = rdr.ReadToEnd()
            myStream.Close()
        Catch
            ' Any error disables the button so it cannot be tried again, and tells the user to
            ' type the rate.
            ButtonInternet.Enabled = False
            Label10.Text = "No internet access.  Please input value manually."
        End Try

    End Sub

    Private Sub Calculate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Tries the same download at startup. The text it reads is not placed in any control; a
        ' failure disables the internet button and shows the manual-entry prompt.
        Try
            Dim request As System.Net.WebClient = New System.Net.WebClient()
            Dim myStream As System.IO.Stream = request.OpenRead("http://www.rates-server.example/currentInterest.txt")
            Dim rdr As New System.IO.StreamReader(myStream)

            ' Get the HTML.
            Dim all_html As String = rdr.ReadToEnd()

            myStream.Close()
        Catch
            ButtonInternet.Enabled = False
            Label10.Text = "No internet access.  Please input value manually."
        End Try

    End Sub
End Class
