''' <summary>
''' Writes one fixed line of text to the console each time RunThread is called.
''' </summary>
Class SimpleThread
    Public Sub RunThread()
        Console.WriteLine("This is from a thread launched by the TextViewer1 application.")
    End Sub
End Class
