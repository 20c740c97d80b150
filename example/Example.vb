' Example start: does the host's part and no more. It creates the stand-in main window, calls
' InitPlugin as the host does when it starts, and runs the window.
Module Example
    Sub Main()
        Dim ui As New CamBamUI
        NumLinesPlugin.InitPlugin(ui)
        Application.Run(ui)
    End Sub
End Module
