' Stands in for the maker's JK_Bibliotekax_4 library, which is not to be had: the helper modules and
' the progress window that src/ calls.
Imports Microsoft.Win32

Public Class JK_Progress
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Text = "Proszę czekać"
        ClientSize = New Drawing.Size(260, 50)
        Controls.Add(New Label With {.Text = "Trwa wczytywanie plików...", .Dock = DockStyle.Fill,
                                     .TextAlign = Drawing.ContentAlignment.MiddleCenter})
    End Sub
End Class

Public Module module_jk_progres
    Public Sub JK_Progres_Pokaz_Center_Form(form As Form, progres As JK_Progress)
        progres.Location = New Drawing.Point(form.Left + (form.Width - progres.Width) \ 2,
                                             form.Top + (form.Height - progres.Height) \ 2)
        progres.Show()
        progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(progres As JK_Progress)
        progres.Hide()
    End Sub
End Module

Public Module Module_JK_Funkcje
    ''' <summary>Lets the window process its events.</summary>
    Public Sub oo()
        Application.DoEvents()
    End Sub
End Module

Public Module Module_Form_Status
    Public STAT_Identyfikator As String = ""

    Public Sub Generuj_New_STAT_Identyfikator()
        STAT_Identyfikator = Guid.NewGuid.ToString
    End Sub
End Module

Public Module Module_Komunikat
    Public Sub JK_Komunikat(Optional okno As IWin32Window = Nothing, Optional ikona As MessageBoxIcon = MessageBoxIcon.Error,
                            Optional tytul As String = "", Optional tresc As String = "")
        MessageBox.Show(okno, tresc, tytul, MessageBoxButtons.OK, ikona)
    End Sub
End Module

''' <summary>Settings under HKCU Software\JK\(product name), or Software\JK when wspolny is True.</summary>
Public Module JK_Rejestry
    Private Function Klucz(wspolny As Boolean) As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\JK" & If(wspolny, "", "\" & Application.ProductName))
    End Function

    Public Function Rejestr_Odczytaj(nazwa As String, wspolny As Boolean) As String
        Using k As RegistryKey = Klucz(wspolny)
            Return k.GetValue(nazwa, "").ToString
        End Using
    End Function

    Public Function Rejestr_Odczytaj_DopiszJakNieMa(nazwa As String, domyslna As String) As String
        Using k As RegistryKey = Klucz(False)
            If k.GetValue(nazwa) Is Nothing Then k.SetValue(nazwa, domyslna)
        End Using
        Return Rejestr_Odczytaj(nazwa, False)
    End Function

    Public Sub Rejestr_Zapisz(nazwa As String, wartosc As String, wspolny As Boolean)
        Using k As RegistryKey = Klucz(wspolny)
            k.SetValue(nazwa, wartosc)
        End Using
    End Sub
End Module

Public Module JK_NIP
    Private ReadOnly Kraje_UE As New Dictionary(Of String, String) From {
        {"AT", "Austria"}, {"BE", "Belgia"}, {"BG", "Bułgaria"}, {"CY", "Cypr"}, {"CZ", "Czechy"},
        {"DE", "Niemcy"}, {"DK", "Dania"}, {"EE", "Estonia"}, {"EL", "Grecja"}, {"GR", "Grecja"},
        {"ES", "Hiszpania"}, {"FI", "Finlandia"}, {"FR", "Francja"}, {"HR", "Chorwacja"}, {"HU", "Węgry"},
        {"IE", "Irlandia"}, {"IT", "Włochy"}, {"LT", "Litwa"}, {"LU", "Luksemburg"}, {"LV", "Łotwa"},
        {"MT", "Malta"}, {"NL", "Holandia"}, {"PL", "Polska"}, {"PT", "Portugalia"}, {"RO", "Rumunia"},
        {"SE", "Szwecja"}, {"SI", "Słowenia"}, {"SK", "Słowacja"}}

    ''' <summary>The Polish name of the EU member state with that code; any other text comes back unchanged.</summary>
    Public Function JK_Oddaj_Kraj_UE_Nazwa(kod As String) As String
        Return If(Kraje_UE.ContainsKey(kod.ToUpper), Kraje_UE(kod.ToUpper), kod)
    End Function
End Module
