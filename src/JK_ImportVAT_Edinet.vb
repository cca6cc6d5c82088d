' Imports invoice data from XML files, either one chosen file or every .xml file in the top level
' of a chosen folder, and lists them as purchase VAT documents in a grid. JK_ImportVAT_Edinet_XML
' picks the files, decodes each with the encoding named in a stored setting, and turns the
' Document-Invoice root of each file into one Dokument_VAT_Class. Line amounts are summed per tax
' rate. The documents collect in the module-level _Dokumenty, which JKDGV shows at the end, so
' JKDGV must be assigned before the routine runs. The save button on the passed form stays
' disabled while reading and is enabled with a document count after a file parses.
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.module_jk_progres

Module JK_ImportVAT_Edinet

    ''' <summary>
    ''' Assigned nowhere in this module, yet the import calls it without a check, so it must be set
    ''' before JK_ImportVAT_Edinet_XML is called.
    ''' </summary>
    Public JKDGV As JK_Bibliotekax_4.JKDGV_Class
    ''' <summary>
    ''' Results of the latest import: replaced by a new collection at its start, set to Nothing when
    ''' a file fails, and passed to the grid at the end.
    ''' </summary>
    Public _Dokumenty As New Dokumenty_VAT_Class

    Public Licznik_Application_DoEvents As Integer = 0
    ''' <summary>
    ''' Shown at the start of each file and hidden once that file either succeeds or fails.
    ''' </summary>
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress

    ''' <summary>
    ''' _form has no declared type, so Button_Zapisz is reached by late binding and any form with
    ''' such a button can be passed.
    ''' </summary>
    Public Sub JK_ImportVAT_Edinet_XML(_form)
        JK_Bibliotekax_4.Module_Form_Status.Generuj_New_STAT_Identyfikator()

        _form.Button_Zapisz.Text = "Rozpocznij import"
        _form.Button_Zapisz.Enabled = False
        ' Read once, so every imported invoice gets this same register.
        Dim rejestrVAT As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr", False).ToString.Trim
        Dim listaplikow As New List(Of String)
        ' The checkbox on the default Form1 instance, not on _form, chooses between a single file
        ' and a whole folder.
        If Form1.CheckBox1.Checked = False Then
            Dim plik As New OpenFileDialog
            plik.Filter = "Plik XML|*.xml"
            plik.FileName = "*.xml"
            plik.ShowDialog()
            ' FileName was preset to "*.xml", so if the dialog is cancelled it keeps that value
            ' and no file is queued.
            If plik.FileName <> "*.xml" Then
                listaplikow.Add(plik.FileName)
            End If
        Else
            Dim dlg As New FolderBrowserDialog
            dlg.ShowNewFolderButton = False
            ' The folder dialog opens at the last folder used, and that folder is saved again only
            ' when the user confirms with OK.
            dlg.SelectedPath = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Ostatnia sciezka", "").ToString.Trim
            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Ostatnia sciezka", dlg.SelectedPath, False)
                ' Only the folder itself is searched, not its subfolders.
                For Each Plik As String In My.Computer.FileSystem.GetFiles(dlg.SelectedPath, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
                    listaplikow.Add(Plik)
                Next
            End If
        End If

        _form.Refresh()
        ' Each import starts from a new, empty collection, also after an earlier failure dropped it.
        _Dokumenty = New Dokumenty_VAT_Class
        ' This call sits outside every Try, so an encoding name that GetEncoding does not
        ' recognise raises to the caller before any file is read.
        Dim DomyslneKodowanie As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Typ kodowania znaków", False).ToString.Trim
        Dim Kodowaniepliku As System.Text.Encoding = System.Text.Encoding.GetEncoding(DomyslneKodowanie)

        For Each sciezkapliku As String In listaplikow
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(_form, JK_Progres)
            Try
                ' The file is decoded with the configured encoding, not by its XML declaration,
                ' because LoadXml below receives an already decoded string.
                Dim objReader As New System.IO.StreamReader(sciezkapliku, Kodowaniepliku)
                Dim text As String = objReader.ReadToEnd
                objReader.Close()

                Dim doc As New System.Xml.XmlDocument
                ' With no resolver, external DTDs or entities that the file refers to are not
                ' loaded.
                doc.XmlResolver = Nothing
                doc.LoadXml(text)

                Try
                    ' The only element directly under the document is its root, so each file
                    ' yields at most one invoice, and only when that root is Document-Invoice
                    ' (case-insensitive).
                    For Each node As Object In doc
                        If TypeOf node Is Xml.XmlElement Then
                            If node.Name.ToUpper = "Document-Invoice".ToUpper Then
                                Dim _dok As New Dokument_VAT_Class

                                For Each node2 As Object In node
                                    If TypeOf node2 Is Xml.XmlElement Then
                                        If node2.Name.ToUpper = "Invoice-Header".ToUpper Then
                                            ' Every imported invoice is recorded as a purchase in
                                            ' the default register.
                                            _dok.TypRejestru = Dokument_VAT_Class._TypRejestru.Zakup
                                            _dok.Rejestr = rejestrVAT
                                            ' The loop variable is typed XmlElement, so a comment
                                            ' or other non-element child here raises a cast error,
                                            ' which the inner Catch reports.
                                            For Each _node As System.Xml.XmlElement In node2
                                                Select Case _node.Name.ToUpper
                                                    Case "InvoiceDate".ToUpper
                                                        _dok.DataWystawienia = _node.InnerText.Trim
                                                    Case "SalesDate".ToUpper
                                                        _dok.DataOperacji = _node.InnerText.Trim
                                                    Case "InvoicePaymentDueDate".ToUpper
                                                        _dok.Termin = _node.InnerText.Trim
                                                    Case "InvoicePaymentTerms".ToUpper
                                                        ' The text with its dot changed to a comma is
                                                        ' converted to a number under the current culture.
                                                        ' For example, "14" or "14.5" gives przelew and "0"
                                                        ' gives gotówka. Text that is not a number throws
                                                        ' and is reported by the inner Catch.
                                                        _dok.FormaPlatnosci = IIf(_node.InnerText.Trim.Replace(".", ",") > 0, "przelew", "gotówka")
                                                    Case "InvoiceNumber".ToUpper : _dok.NrDokumentu = _node.InnerText.Trim
                                                    Case "InvoiceCurrency".ToUpper : _dok.Waluta = _node.InnerText.Trim
                                                End Select
                                            Next

                                        End If

                                        If node2.Name.ToUpper = "Invoice-Parties".ToUpper Then
                                            For Each _node As System.Xml.XmlElement In node2
                                                Select Case _node.Name.ToUpper
                                                    ' Only the Buyer party is read, and its fields go
                                                    ' into Podmiot. Other parties are passed over.
                                                    Case "Buyer".ToUpper
                                                        For Each _node2 As System.Xml.XmlElement In _node
                                                            Select Case _node2.Name.ToUpper
                                                                Case "CodeByBuyer".ToUpper : _dok.Podmiot.Kod = _node2.InnerText.Trim
                                                                Case "Name".ToUpper : _dok.Podmiot.Nazwa_rozbij_na_123(_node2.InnerText.Trim)
                                                                Case "TaxID".ToUpper : _dok.Podmiot.NIP_rozbij_na_NIP_i_kraj(_node2.InnerText.Trim)
                                                                ' The country value is converted by the library into
                                                                ' a country name before it is stored.
                                                                Case "Country".ToUpper : _dok.Podmiot.Adres.Kraj = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_node2.InnerText.Trim)
                                                                Case "StreetAndNumber".ToUpper : _dok.Podmiot.Adres.Ulica = _node2.InnerText.Trim
                                                                Case "CityName".ToUpper : _dok.Podmiot.Adres.Miasto = _node2.InnerText.Trim
                                                                Case "PostalCode".ToUpper : _dok.Podmiot.Adres.KodPocztowy = _node2.InnerText.Trim
                                                            End Select
                                                        Next
                                                End Select

                                            Next
                                        End If

                                        If node2.Name.ToUpper = "Invoice-Lines".ToUpper Then
                                            For Each _node As System.Xml.XmlElement In node2
                                                Select Case _node.Name.ToUpper
                                                    Case "Line".ToUpper
                                                        ' These are reset for each Line, so a Line-Item
                                                        ' without NetAmount or TaxAmount adds 0 for that
                                                        ' amount.
                                                        Dim Nettorozliczenie As Double = 0
                                                        Dim vatRozliczenie As Double = 0
                                                        Dim VATStawka As String = ""

                                                        For Each _node2 As System.Xml.XmlElement In _node
                                                            If _node2.Name.ToUpper = "Line-Item".ToUpper Then
                                                                For Each _node3 As System.Xml.XmlElement In _node2
                                                                    Select Case _node3.Name.ToUpper
                                                                        Case "TaxRate".ToUpper : VATStawka = _node3.InnerText.Trim
                                                                        ' The dot becomes a comma before the implicit
                                                                        ' conversion to Double, so under a comma-decimal
                                                                        ' culture "100.50" becomes 100.5.
                                                                        Case "NetAmount".ToUpper : Nettorozliczenie = _node3.InnerText.Trim.Replace(".", ",")
                                                                        Case "TaxAmount".ToUpper : vatRozliczenie = _node3.InnerText.Trim.Replace(".", ",")
                                                                    End Select
                                                                Next
                                                                Dim pozycja As New Dokument_VAT_Class.Pozycja

                                                                ' There is one position per tax rate. For example,
                                                                ' two lines at rate 23 with net 100 and 50 and VAT
                                                                ' 23 and 11.5 end up as a single position with net
                                                                ' 150 and VAT 34.5.
                                                                Dim indexStawki As Integer = _dok.Pozycja_Odszukaj_By_Stawka(VATStawka)
                                                                If indexStawki = -1 Then
                                                                    ' ZW and NP are markers rather than numbers: both
                                                                    ' store rate 0, and the flag tells them apart. Any
                                                                    ' other value must convert to a number or the inner
                                                                    ' Catch fires.
                                                                    If VATStawka.ToUpper = "ZW" Then
                                                                        pozycja.StawkaVAT = 0
                                                                        pozycja.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.ZW
                                                                    ElseIf VATStawka.ToUpper = "NP" Then
                                                                        pozycja.StawkaVAT = 0
                                                                        pozycja.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.NP
                                                                    Else
                                                                        pozycja.StawkaVAT = CDbl(VATStawka.Trim.Replace(".", ","))
                                                                        pozycja.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalny
                                                                    End If
                                                                    pozycja.RodzajZakupu = Dokument_VAT_Class.Pozycja._RodzajZakupu.Towary
                                                                    pozycja.Netto_Wal += Nettorozliczenie
                                                                    pozycja.VAT_Wal += vatRozliczenie
                                                                    ' No exchange rate is applied, so the base amounts
                                                                    ' equal the amounts in the invoice currency.
                                                                    pozycja.Netto = pozycja.Netto_Wal
                                                                    pozycja.VAT = pozycja.VAT_Wal
                                                                    _dok.Pozycje_AddNew(pozycja)
                                                                Else
                                                                    ' The position is read, updated and written back at
                                                                    ' the same index, so the change reaches the stored
                                                                    ' array whether Pozycja is a value type or a
                                                                    ' reference type.
                                                                    pozycja = _dok.Pozycje(indexStawki)
                                                                    pozycja.Netto_Wal += Nettorozliczenie
                                                                    pozycja.VAT_Wal += vatRozliczenie
                                                                    pozycja.Netto = pozycja.Netto_Wal
                                                                    pozycja.VAT = pozycja.VAT_Wal
                                                                    _dok.Pozycje(indexStawki) = pozycja
                                                                End If

                                                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                                            End If
                                                        Next
                                                End Select

                                            Next
                                        End If

                                    End If
                                Next
                                ' The invoice is added even when one of its sections is missing,
                                ' and then keeps whatever defaults it has.
                                _Dokumenty.AddNew(_dok)
                            End If
                        End If
                    Next
                    ' This runs after each parsed file, so with several files the label shows a
                    ' running total. Dokumenty_VAT can still be Nothing when no invoice was added,
                    ' and the count is then 0.
                    _form.Button_Zapisz.Text = "Rozpocznij import, liczba dokumentów: " & If(IsNothing(_Dokumenty.Dokumenty_VAT), 0, _Dokumenty.Dokumenty_VAT.Length)
                    _form.Button_Zapisz.Refresh()
                    _form.Button_Zapisz.Enabled = True
                    JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)

                Catch ex As Exception
                    JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                    ' Reached for faults in the content, such as number conversions or non-element
                    ' children, after the XML itself has loaded.
                    JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(, , "Błąd dekodowania danych pliku XML", ex.Message)
                    _form.Button_Zapisz.Text = "Rozpocznij import"
                    ' After any failure the collection is dropped and no further file is read, so
                    ' the final refresh shows an empty grid.
                    _Dokumenty = Nothing
                    Exit For
                End Try

            Catch ex As Exception
                ' Reached when the file cannot be read or the text is not well-formed XML. As in
                ' the inner Catch, the collection is dropped and the loop stops.
                JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(, , "Błąd struktury XML", "Błąd struktury XML " & ex.Message)
                _form.Button_Zapisz.Text = "Rozpocznij import"
                _Dokumenty = Nothing
                Exit For
            End Try
        Next
        ' Filters are cleared before the reload. The grid gets the array only when at least one
        ' document exists; otherwise it is refreshed empty, which also happens when the import
        ' failed.
        JKDGV.Usun_Filtry_DGV()
        If Not IsNothing(_Dokumenty) AndAlso _
                Not IsNothing(_Dokumenty.Dokumenty_VAT) Then
            JKDGV.Odswiez_DGV(True, _Dokumenty.Dokumenty_VAT, False)
        Else
            JKDGV.Odswiez_DGV(False, Nothing, False)
        End If
    End Sub



End Module
