' The runtime's Beep throws off Windows, so PdfManager's unqualified Beep() binds to this one, which makes no sound.
Friend Module Sound
    Friend Sub Beep()
    End Sub
End Module
