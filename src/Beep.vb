' Stand-in for the runtime's Beep, which throws off Windows: PdfManager's unqualified Beep() binds here and makes no sound.
Friend Module Sound
    Friend Sub Beep()
    End Sub
End Module
