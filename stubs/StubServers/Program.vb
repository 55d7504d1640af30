' Stands in for the outside servers the samples and the product reach: starts the HTTP stand-in
' (the rates server and the website, reached through http_proxy) and the SMTP stand-in (the mail
' server of System.Web.Mail.SmtpMail), both on 127.0.0.1. Started by stubs/env.sh.
' Usage: StubServers.exe <http port> <smtp port> <folder served> <folder for received mail>
Module Program

    ''' <summary>
    ''' Starts both servers and keeps the process running until it is ended.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        Dim http As New HttpStub(Integer.Parse(args(0)), args(2))
        Dim smtp As New SmtpStub(Integer.Parse(args(1)), args(3))
        http.Start()
        smtp.Start()
        Console.WriteLine("HTTP stand-in on 127.0.0.1:" & args(0) & " serving " & args(2))
        Console.WriteLine("SMTP stand-in on 127.0.0.1:" & args(1) & " storing mail in " & args(3))
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
