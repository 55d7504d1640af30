' Stands in for the mail server that System.Web.Mail.SmtpMail sends to (TextViewer1's Form2, "Send
' Email"): an SMTP server on 127.0.0.1 that stores each message it receives as one file,
' <folder>/<time>-<number>.eml, the envelope first (X-Envelope-From, X-Envelope-To lines).
Public Class SmtpStub
    Inherits LoopbackServer

    Private m_folder As String
    Private Shared s_count As Integer

    ''' <summary>
    ''' Prepares the server on 127.0.0.1:<paramref name="port"/>, storing mail in
    ''' <paramref name="folder"/>.
    ''' </summary>
    Public Sub New(ByVal port As Integer, ByVal folder As String)
        MyBase.New(port)
        m_folder = folder
        Directory.CreateDirectory(folder)
    End Sub

    ' One SMTP session (RFC 5321 commands that clients send without extensions).
    Protected Overrides Sub Serve(ByVal state As Object)
        Using client As TcpClient = DirectCast(state, TcpClient)
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim writer As New StreamWriter(stream, Encoding.ASCII)
                writer.NewLine = vbCrLf
                writer.AutoFlush = True
                Dim sender As String = Nothing
                Dim recipients As New List(Of String)
                writer.WriteLine("220 127.0.0.1 SMTP stand-in ready")
                Do
                    Dim line As String = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "HELO", "EHLO"
                            writer.WriteLine("250 127.0.0.1")
                        Case "MAIL"
                            sender = EnvelopeAddress(line)
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "RCPT"
                            If sender Is Nothing Then
                                writer.WriteLine("503 MAIL first")
                            Else
                                ' Every recipient is accepted here without any check, where a real
                                ' SMTP server may refuse an address it does not serve with a 550
                                ' reply.
                                recipients.Add(EnvelopeAddress(line))
                                writer.WriteLine("250 OK")
                            End If
                        Case "DATA"
                            If recipients.Count = 0 Then
                                writer.WriteLine("503 RCPT first")
                            Else
                                writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                                Dim message As New StringBuilder()
                                Do
                                    Dim dataLine As String = reader.ReadLine()
                                    If dataLine Is Nothing OrElse dataLine = "." Then Exit Do
                                    If dataLine.StartsWith(".") Then dataLine = dataLine.Substring(1)
                                    message.Append(dataLine).Append(vbCrLf)
                                Loop
                                Store(sender, recipients, message.ToString())
                                sender = Nothing
                                recipients.Clear()
                                writer.WriteLine("250 OK: message stored")
                            End If
                        Case "RSET"
                            sender = Nothing
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "NOOP"
                            writer.WriteLine("250 OK")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            writer.WriteLine("502 Command not implemented")
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away mid-session; nothing is stored.
            End Try
        End Using
    End Sub

    ' The address between < and > of "MAIL FROM:<a>" or "RCPT TO:<a>".
    Private Shared Function EnvelopeAddress(ByVal line As String) As String
        Dim start As Integer = line.IndexOf("<"c)
        Dim finish As Integer = line.IndexOf(">"c)
        If start < 0 OrElse finish < start Then Return line.Substring(line.IndexOf(":"c) + 1).Trim()
        Return line.Substring(start + 1, finish - start - 1)
    End Function

    ''' <summary>
    ''' Each message is kept as a file in the folder and is never relayed or delivered to its
    ''' recipients, as a real mail server would do.
    ''' </summary>
    Private Sub Store(ByVal sender As String, ByVal recipients As List(Of String), ByVal message As String)
        Dim number As Integer = Interlocked.Increment(s_count)
        Dim name As String = Path.Combine(m_folder, DateTime.UtcNow.ToString("yyyyMMddHHmmssfff") & "-" & number & ".eml")
        Dim text As String = "X-Envelope-From: " & sender & vbCrLf & _
            "X-Envelope-To: " & String.Join(", ", recipients.ToArray()) & vbCrLf & message
        ' Written under another name first, so a reader never sees half a message.
        File.WriteAllText(name & ".part", text)
        File.Move(name & ".part", name)
    End Sub

End Class
