Module Program

    ''' <summary>Gives the settings that the import reads a value on a new install, then opens Form1.</summary>
    <STAThread>
    Sub Main()
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Typ kodowania znaków", "utf-8")
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Domyślny rejestr", "Zakupy")
        Application.EnableVisualStyles()
        Application.Run(Form1)
    End Sub

End Module
