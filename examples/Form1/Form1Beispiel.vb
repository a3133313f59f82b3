' Opens the settings dialog Form1 and does nothing more.
Module Form1Beispiel
    Sub Main()
        System.Windows.Forms.Application.Run(New SchulfixAppSync.Form1)
    End Sub
End Module
