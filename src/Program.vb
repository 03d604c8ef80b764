''' <summary>
''' The start: runs the tray program until its 終了 item ends it.
''' </summary>
Module Program
    Sub Main()
        Application.Run(New AppController())
    End Sub
End Module
