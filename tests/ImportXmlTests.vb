Imports JK_Bibliotekax_4
Imports JK_ImportVAT_Edinet

''' <summary>Each job run as a user runs it: Form1's buttons, the real dialogs answered from a timer.</summary>
Public Class ImportXmlTests
    Implements IDisposable

    ''' <summary>
    ''' In xUnit each test gets its own instance, so each test gets its own random folder, which
    ''' Dispose deletes with its subfolders.
    ''' </summary>
    Private ReadOnly Katalog As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The My.Forms default instance, the same object Program.Main passes to Application.Run.
    ''' </summary>
    Private ReadOnly Okno As Form1
    ''' <summary>
    ''' Titles of the windows closed after the dialog; the list is replaced at each Wczytaj.
    ''' </summary>
    Private Komunikaty As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(Katalog)
        ' Reset so each test starts from utf-8 and Zakupy, whatever an earlier test wrote.
        JK_Rejestry.Rejestr_Zapisz("Typ kodowania znaków", "utf-8", False)
        JK_Rejestry.Rejestr_Zapisz("Domyślny rejestr", "Zakupy", False)
        Okno = JK_ImportVAT_Edinet.My.MyProject.Forms.Form1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Setting it to Nothing disposes the form, so the next test gets a new Form1.
        JK_ImportVAT_Edinet.My.MyProject.Forms.Form1 = Nothing
        Directory.Delete(Katalog, True)
    End Sub

    ''' <summary>
    ''' Each linie entry is "rate net tax", so "23 100.50 23.12" gives TaxRate 23, NetAmount 100.50
    ''' and TaxAmount 23.12; nazwa goes in unescaped, so it must hold no markup characters.
    ''' </summary>
    Private Shared Function Faktura(nazwa As String, ParamArray linie() As String) As String
        Dim xml As String = "<Document-Invoice><Invoice-Header><InvoiceNumber>FV/1</InvoiceNumber>" &
            "<InvoiceDate>2026-12-01</InvoiceDate><InvoicePaymentTerms>14</InvoicePaymentTerms></Invoice-Header>" &
            "<Invoice-Parties><Buyer><Name>" & nazwa & "</Name><TaxID>PL5260250274</TaxID><Country>DE</Country>" &
            "</Buyer></Invoice-Parties><Invoice-Lines>"
        For Each linia As String In linie
            Dim pola() As String = linia.Split(" "c)
            xml &= "<Line><Line-Item><TaxRate>" & pola(0) & "</TaxRate><NetAmount>" & pola(1) &
                "</NetAmount><TaxAmount>" & pola(2) & "</TaxAmount></Line-Item></Line>"
        Next
        Return xml & "</Invoice-Lines></Document-Invoice>"
    End Function

    Private Function Plik(nazwa As String, tresc As String, Optional kodowanie As String = "utf-8") As String
        Dim sciezka As String = Path.Combine(Katalog, nazwa)
        ' Creates any subfolders named in nazwa, as in kat/pod/c.xml.
        Directory.CreateDirectory(Path.GetDirectoryName(sciezka))
        File.WriteAllText(sciezka, tresc, Text.Encoding.GetEncoding(kodowanie))
        Return sciezka
    End Function

    ''' <summary>Clicks "Wczytaj XML"; the dialog gets the file (Nothing cancels it), message boxes are closed.</summary>
    Private Sub Wczytaj(odpowiedz As String, Optional folder As Boolean = False)
        Komunikaty = New List(Of String)
        Okno.Show()
        Okno.CheckBox1.Checked = folder
        Dim dialogObsluzony As Boolean = False
        ' PerformClick returns only after the handler ends, and the dialog runs its own modal loop
        ' inside it, so this timer, ticking on the same thread, answers the dialog and closes the
        ' message boxes.
        Dim zegar As New Timer With {.Interval = 100}
        AddHandler zegar.Tick,
            Sub()
                ' The list is copied because closing a form changes OpenForms during the walk.
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                    ' The first other visible window is taken as the file or folder dialog, and
                    ' any later one as a message box.
                    If f Is Okno OrElse TypeOf f Is JK_Progress OrElse Not f.Visible Then Continue For
                    If dialogObsluzony Then
                        Komunikaty.Add(f.Text)
                        f.Close()
                    ElseIf odpowiedz Is Nothing Then
                        f.CancelButton.PerformClick()
                    Else
                        ' The folder dialog already holds the setting; it must be written back on OK.
                        If folder Then JK_Rejestry.Rejestr_Zapisz("Ostatnia sciezka", "", False) Else Pole(f).Text = odpowiedz
                        f.AcceptButton.PerformClick()
                    End If
                    dialogObsluzony = True
                    ' One window per tick, so the dialog and each message box get their own tick.
                    Return
                Next
            End Sub
        zegar.Start()
        Okno.Button_WczytajXML.PerformClick()
        zegar.Stop()
        ' Fails when no dialog appeared during the click.
        Assert.True(dialogObsluzony)
    End Sub

    ''' <summary>
    ''' Depth-first search of nested controls for the combo box showing *.xml; gives Nothing when
    ''' there is none.
    ''' </summary>
    Private Shared Function Pole(c As Control) As Control
        For Each dziecko As Control In c.Controls
            If TypeOf dziecko Is ComboBox AndAlso dziecko.Text = "*.xml" Then Return dziecko
            Dim znalezione As Control = Pole(dziecko)
            If znalezione IsNot Nothing Then Return znalezione
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub Start_DajeUstawieniomWartosciIOtwieraForm1()
        ' With no entry assembly (the test host), Mono names the product after the calling assembly, the stand-in.
        Using klucz = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK\" & GetType(JK_Rejestry).Assembly.GetName.Name)
            ' The constructor wrote both values, so these deletes succeed (DeleteValue throws on a
            ' missing value), and Main must write the defaults again.
            klucz.DeleteValue("Typ kodowania znaków")
            klucz.DeleteValue("Domyślny rejestr")
        End Using
        Dim otwarte As Boolean = False
        Dim zegar As New Timer With {.Interval = 100}
        AddHandler zegar.Tick,
            Sub()
                ' Form1 is shown with Button_Zapisz disabled, as before any read; closing every
                ' visible form then ends Application.Run, so Main returns.
                otwarte = Okno.Visible AndAlso Not Okno.Button_Zapisz.Enabled
                For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(o) o.Visible).ToList
                    f.Close()
                Next
            End Sub
        zegar.Start()
        Program.Main()
        zegar.Stop()

        Assert.True(otwarte)
        Assert.Equal({"utf-8", "Zakupy"}, {JK_Rejestry.Rejestr_Odczytaj("Typ kodowania znaków", False),
                                           JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr", False)})
    End Sub

    <Fact>
    Public Sub JedenPlik_DajeDokumentZPozycjamiWgStawek()
        ' A non-default value, so dok.Rejestr proves the setting is used.
        JK_Rejestry.Rejestr_Zapisz("Domyślny rejestr", "Rejestr testowy", False)
        ' The two 23 lines merge: net 100.50 + 50.00 = 150.5 and VAT 23.12 + 11.50 = 34.62; the ZW
        ' line stays a separate entry.
        Wczytaj(Plik("fv.xml", Faktura("Firma", "23 100.50 23.12", "ZW 10.00 0", "23 50.00 11.50")))

        Dim dok As JK_Struktury.Dokument_VAT_Class = Assert.Single(_Dokumenty.Dokumenty_VAT)
        Assert.Equal("Rejestr testowy", dok.Rejestr)
        Assert.Equal("przelew", dok.FormaPlatnosci)
        Assert.Equal(New Date(2026, 12, 1), dok.DataWystawienia)
        Assert.Equal({"PL", "5260250274", "Niemcy"}, {dok.Podmiot.NIP_Kraj, dok.Podmiot.NIP, dok.Podmiot.Adres.Kraj})
        Assert.Equal(2, dok.Pozycje.Length)
        ' Rounded because the double sum need not be exactly 34.62.
        Assert.Equal({23, 150.5, 34.62}, {dok.Pozycje(0).StawkaVAT, dok.Pozycje(0).Netto, Math.Round(dok.Pozycje(0).VAT, 2)})
        Assert.Equal(JK_Struktury.StawkaVAT_Flaga_Enum.ZW, dok.Pozycje(1).StawkaVAT_Flaga)
        Assert.Equal({0, 10}, {dok.Pozycje(1).StawkaVAT, dok.Pozycje(1).Netto})
        Assert.Equal(1, Okno.DataGridView1.Rows.Count)
        Assert.Equal("Rozpocznij import, liczba dokumentów: 1", Okno.Button_Zapisz.Text)
        Assert.True(Okno.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Folder_CzytaTylkoJegoPlikiIZapamietujeSciezke()
        ' c.xml lies in the subfolder pod, so expecting two documents shows that subfolders are
        ' not read.
        Dim folder As String = Path.GetDirectoryName(Plik("kat/a.xml", Faktura("A", "8 1 0.08")))
        Plik("kat/b.xml", Faktura("B", "8 1 0.08"))
        Plik("kat/pod/c.xml", Faktura("C", "8 1 0.08"))
        JK_Rejestry.Rejestr_Zapisz("Ostatnia sciezka", folder, False)
        Wczytaj(folder, True)

        Assert.Equal(2, _Dokumenty.Dokumenty_VAT.Length)
        Assert.Equal(2, Okno.DataGridView1.Rows.Count)
        Assert.Equal(folder, JK_Rejestry.Rejestr_Odczytaj("Ostatnia sciezka", False))
    End Sub

    <Fact>
    Public Sub Kodowanie_ZUstawien()
        ' The file is written in windows-1250 with no encoding declaration, so the Polish letters
        ' survive only if the read uses this setting.
        JK_Rejestry.Rejestr_Zapisz("Typ kodowania znaków", "windows-1250", False)
        Wczytaj(Plik("fv.xml", Faktura("Żółć Spółka", "23 1 0.23"), "windows-1250"))

        Assert.Equal("Żółć Spółka", _Dokumenty.Dokumenty_VAT(0).Podmiot.Nazwa1)
    End Sub

    <Fact>
    Public Sub Bledy_SaZglaszane_KolejnyImportDziala()
        ' A cut-off document gives one structure message, an empty grid and no count on the
        ' button.
        Wczytaj(Plik("zly.xml", "<Document-Invoice><Invoice-Header>"))
        Assert.Equal({"Błąd struktury XML"}, Komunikaty)
        Assert.Equal(0, Okno.DataGridView1.Rows.Count)
        Assert.Equal("Rozpocznij import", Okno.Button_Zapisz.Text)

        Wczytaj(Plik("stawka.xml", Faktura("Firma", "abc 1 0")))
        Assert.Equal({"Błąd dekodowania danych pliku XML"}, Komunikaty)
        Assert.Equal(0, Okno.DataGridView1.Rows.Count)

        Wczytaj(Plik("dobry.xml", Faktura("Firma", "23 1 0.23")))
        Assert.Empty(Komunikaty)
        Assert.Equal(1, Okno.DataGridView1.Rows.Count)

        ' Another root is skipped silently, yet the read completes with a count of 0.
        Wczytaj(Plik("inny.xml", "<Order/>"))
        Assert.Empty(Komunikaty)
        Assert.Equal("Rozpocznij import, liczba dokumentów: 0", Okno.Button_Zapisz.Text)

        ' A bad file ends a folder's read; the good files beside it are not reported as bad.
        Dim folder As String = Path.GetDirectoryName(Plik("kat/zly.xml", "<Document-Invoice>"))
        Plik("kat/a.xml", Faktura("A", "8 1 0.08"))
        Plik("kat/b.xml", Faktura("B", "8 1 0.08"))
        JK_Rejestry.Rejestr_Zapisz("Ostatnia sciezka", folder, False)
        Wczytaj(folder, True)
        Assert.Equal({"Błąd struktury XML"}, Komunikaty)
        Assert.Equal(0, Okno.DataGridView1.Rows.Count)

        ' Cancelling leaves the button in its start state: plain text and disabled.
        Wczytaj(Nothing)
        Assert.Equal(0, Okno.DataGridView1.Rows.Count)
        Assert.Equal("Rozpocznij import", Okno.Button_Zapisz.Text)
        Assert.False(Okno.Button_Zapisz.Enabled)
    End Sub

End Class
