''' <summary>
''' Starts the demo: the skin engine with the skin file shipped beside the program, then Form3.
''' </summary>
Module Program
    Sub Main()
        Dim engine As New CMySkinEngine
        engine.SkinFile = IO.Path.Combine(Application.StartupPath, "Skins", "Default.xml")
        engine.StartEngine()
        Application.Run(New Form3)
        engine.EndEngine()
    End Sub
End Module
