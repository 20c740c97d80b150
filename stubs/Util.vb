' Stand-in for the host program's utilities (CamBam.Util): only what the plug-in calls.
Namespace CamBam.Util

    Public Class TextTranslation
        ' The host's language here is English, so a text is its own translation.
        Public Shared Function Translate(text As String) As String
            Return text
        End Function
    End Class

End Namespace
