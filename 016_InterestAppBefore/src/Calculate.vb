Imports System.IO
Imports System.Net

''' <summary>
''' Each entry is one month's row: the principal left after that month's payment, rounded to
''' whole units.
''' </summary>
Public Class AmortizationMonth
    Public Number As Integer
    Public BalanceOfPrincipal As Double
End Class

Partial Public Class Calculate

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Const NumBars As Integer = 20

    Private Principal As Double = 0
    Private Interest As Double
    Private LoanYears As Double
    Private MonthlyInterest As Double
    Private NumberMonths As Double
    Private MonthlyPayment As Double
    Private tmp As Double

    Private AmortizationTable As New Collection

    <STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New Calculate)
    End Sub

#Region "Click Events"
    Private Sub ButtonCalculate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCalculate.Click
        'convert inputs to doubles
        Principal = Convert.ToDouble(TextPrincipal.Text)
        Interest = Convert.ToDouble(TextInterest.Text)
        LoanYears = Convert.ToDouble(ComboYears.Text)

        'compute using the formula
        NumberMonths = LoanYears * 12
        ' The rate is entered as an annual percent, so divide by 12 months and by 100. For
        ' example, 6 becomes 0.005.
        MonthlyInterest = Interest / 1200

        ' This is the standard annuity payment. With 100000 at 6% for 30 years, tmp =
        ' 1.005^-360 ≈ 0.166, so the payment is 500 / 0.834 ≈ 599.55. A zero rate makes tmp 1
        ' and the division 0/0, so the principal is then simply spread over the months.
        tmp = (1 + MonthlyInterest) ^ (-NumberMonths)
        MonthlyPayment = Principal * (MonthlyInterest / (1 - tmp))
        If MonthlyInterest = 0 Then MonthlyPayment = Principal / NumberMonths

        'display the results
        TextOutput.Text = "You will pay " & Format(MonthlyPayment, "C") & " each month for " & CStr(NumberMonths) & " months."
        TextOutput.Text = TextOutput.Text & ControlChars.CrLf & "Total payment is " & Format(MonthlyPayment * NumberMonths, "C") & "."

        Amortize()
    End Sub
#End Region

#Region "Amortize"

    Private Sub Amortize()
        Dim MonthlyPrincipal As Double = 0
        Dim InterestAmount As Double = 0
        Dim BalanceOfPrincipal As Double = 0
        Dim LabelText As String
        Dim BarWidth As Integer = 13
        Dim LineSpacing As Integer = 21
        Dim Mypen As New Pen(System.Drawing.Color.Black)

        Dim Start As System.Drawing.Point

        Dim Height As Integer
        Dim ScaleHeight As Integer
        Dim ScaleWidth As Integer

        Dim MonthNum As Integer
        Dim CurrentMonth As AmortizationMonth

        Dim TempPrincipal As Double = 0

        Start.X = 44
        Start.Y = 92

        'position original top and right corner for first bar
        Height = PictureBox1.Height - Start.Y 'height of bar
        ScaleHeight = 84
        ScaleWidth = 260 'prepare scale for length of the month bar

        Dim g As System.Drawing.Graphics

        'initialize amortization table
        AmortizationTable = New Collection

        ' The chart is drawn on an image that the picture box keeps and repaints.
        PictureBox1.Image = New Bitmap(PictureBox1.Width, PictureBox1.Height)
        g = System.Drawing.Graphics.FromImage(PictureBox1.Image)

        'clean the picture box's background
        g.Clear(System.Drawing.Color.LightGray)

        'draw x and y axes
        g.DrawLine(Mypen, Start.X, Start.Y, Start.X, Start.Y - ScaleHeight)

        g.DrawLine(Mypen, Start.X, Start.Y, Start.X + ScaleWidth, Start.Y)

        'print extreme values of Y axis scale 
        Dim printFont As New Font(System.Drawing.FontFamily.GenericSansSerif, 12, FontStyle.Regular, GraphicsUnit.Pixel)

        ' Below 1000 the label shows whole units. Below a million it shows thousands with "k",
        ' for example 250000 as "$250k". Above that it shows millions with one decimal.
        If Principal < 1000 Then
            LabelText = "$" & Convert.ToInt32(Principal).ToString()
        Else
            If Principal < 1000000 Then
                LabelText = "$" & Convert.ToInt32(Principal / 1000).ToString() & "k"
            Else
                LabelText = "$" & Format(Principal / 1000000, "###.#") & "m"
            End If
        End If

        g.DrawString(LabelText, printFont, System.Drawing.Brushes.Blue, 1, 2)

        BalanceOfPrincipal = Principal / 2

        If BalanceOfPrincipal < 1000 Then
            LabelText = "$" & Convert.ToInt32(BalanceOfPrincipal).ToString()
        Else
            If BalanceOfPrincipal < 1000000 Then
                LabelText = "$" & Convert.ToInt32(BalanceOfPrincipal / 1000).ToString() & "k"
            Else
                LabelText = "$" & Format(BalanceOfPrincipal / 1000000, "###.#") & "m"
            End If
        End If

        g.DrawString(LabelText, printFont, System.Drawing.Brushes.Blue, 1, 41)

        g.DrawString("$0", printFont, System.Drawing.Brushes.Blue, 1, 79)

        g.DrawString("Month", printFont, System.Drawing.Brushes.DarkGreen, 1, 93)

        For x As Integer = 0 To 4
            ' Five ticks 21 px apart span 0 to 84 px, matching ScaleHeight.
            g.DrawLine(New Pen(System.Drawing.Color.Black), Start.X - 2, Start.Y - x * LineSpacing, Start.X, Start.Y - x * LineSpacing)
        Next

        For x As Integer = 0 To NumBars - 1
            ' Twenty ticks 13 px apart span 260 px, matching ScaleWidth, one tick per bar.
            g.DrawLine(New Pen(System.Drawing.Color.Black), Start.X + x * BarWidth, Start.Y, Start.X + x * BarWidth, Start.Y + 2)
        Next

        'print extreme values of X axis scale (time)
        For x As Integer = 0 To NumBars - 1 Step 2
            ' Tick x stands for month N*x/20, and only every second tick is labelled. With 360
            ' months the labels read 0, 36, 72, and so on.
            g.DrawString(Convert.ToInt32(NumberMonths * (x / NumBars)).ToString(), printFont, System.Drawing.Brushes.DarkGreen, Start.X + x * BarWidth - 3, 93)
        Next

        BalanceOfPrincipal = Principal

        'fill in the amortization table
        For MonthNum = 1 To CInt(NumberMonths) + 1

            InterestAmount = BalanceOfPrincipal * MonthlyInterest
            MonthlyPrincipal = MonthlyPayment - InterestAmount
            TempPrincipal = BalanceOfPrincipal - MonthlyPrincipal

            'Add new entries to the collection
            CurrentMonth = New AmortizationMonth
            CurrentMonth.Number = MonthNum
            CurrentMonth.BalanceOfPrincipal = Convert.ToInt32(TempPrincipal)
            AmortizationTable.Add(CurrentMonth)
            CurrentMonth = Nothing

            BalanceOfPrincipal = TempPrincipal

        Next

        Dim MonthlyPrincipalLeft As Double
        Dim NumOfMonths As Integer
        Dim BarHeight As Integer
        Dim NumMonthsPerBar As Integer
        Dim i, j As Integer

        For i = 0 To NumBars - 1

            NumOfMonths = 0
            TempPrincipal = 0

            Debug.WriteLine("AmortizationTable count is " & AmortizationTable.Count.ToString & ", first j is " & CInt(i / NumBars * NumberMonths).ToString)

            ' Bar i averages months CInt(i/20*N) through CInt((i+1)/20*N), inclusive at both
            ' ends, so neighbouring bars share their boundary month. The Collection is
            ' 1-based, hence j + 1. With N = 360, bar 0 averages j = 0 to 18.
            For j = CInt(i / NumBars * NumberMonths) To CInt((i + 1) / NumBars * NumberMonths)
                'average for fewer months
                TempPrincipal = TempPrincipal + CType(AmortizationTable.Item(j + 1), AmortizationMonth).BalanceOfPrincipal
                NumOfMonths = NumOfMonths + 1
            Next

            Debug.WriteLine("j is " & j.ToString & ", i is " & i.ToString)

            MonthlyPrincipalLeft = TempPrincipal / NumOfMonths
            ' The full principal maps to ScaleHeight (84 px), the same length as the y axis. A
            ' balance of half the principal gives a 42 px bar.
            BarHeight = CInt(MonthlyPrincipalLeft / Principal * ScaleHeight)
            g.FillRectangle(New SolidBrush(System.Drawing.Color.Red), Start.X + 1 + BarWidth * i, Start.Y - BarHeight, 10, BarHeight)

        Next
        printFont.Dispose()
        Mypen.Dispose()
        g.Dispose()

    End Sub

#End Region

#Region "Paint"

    Private Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        If Principal = 0 Then Exit Sub

    End Sub

#End Region

#Region "Internet"

    Private Sub ButtonInternet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInternet.Click

        Dim web As New WebClient()

        Dim strm As Stream = web.OpenRead("http://www.rates.example/currentInterest.txt")

        Dim read As New StreamReader(strm)

        ' The whole response body becomes the rate text. It is only parsed when Calculate is
        ' clicked.
        TextInterest.Text = read.ReadToEnd

        strm.Close()
    End Sub

#End Region

End Class
