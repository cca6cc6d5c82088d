' Stands in for the maker's JK_Bibliotekax_4 library, which is not to be had: the document structures
' that src/ fills, with only the members it calls.
Public Module JK_Struktury

    ''' <summary>Appends to an array that may be Nothing.</summary>
    Private Sub Dopisz(Of T)(ByRef tablica() As T, element As T)
        If tablica Is Nothing Then
            tablica = {element}
        Else
            ReDim Preserve tablica(tablica.Length)
            tablica(tablica.Length - 1) = element
        End If
    End Sub

    Public Enum StawkaVAT_Flaga_Enum
        Normalny
        ZW
        NP
    End Enum

    Public Class Dokumenty_VAT_Class
        Public Dokumenty_VAT() As Dokument_VAT_Class

        Public Sub AddNew(dok As Dokument_VAT_Class)
            Dopisz(Dokumenty_VAT, dok)
        End Sub
    End Class

    Public Class Dokument_VAT_Class
        Public Enum _TypRejestru
            Zakup
        End Enum

        Public Structure Pozycja
            Public Enum _RodzajZakupu
                Towary
            End Enum
            Public StawkaVAT As Double
            Public StawkaVAT_Flaga As StawkaVAT_Flaga_Enum
            Public RodzajZakupu As _RodzajZakupu
            Public Netto As Double
            Public VAT As Double
            Public Netto_Wal As Double
            Public VAT_Wal As Double
        End Structure

        Public TypRejestru As _TypRejestru
        Public Rejestr As String = ""
        Public NrDokumentu As String = ""
        Public Waluta As String = ""
        Public FormaPlatnosci As String = ""
        Public DataWystawienia As Date
        Public DataOperacji As Date
        Public Termin As Date
        Public Podmiot As New Podmiot_Class
        Public Pozycje() As Pozycja

        Public Sub Pozycje_AddNew(p As Pozycja)
            Dopisz(Pozycje, p)
        End Sub

        ''' <summary>Index of the entry with the rate given as text ("ZW", "NP" or a number), -1 when none.</summary>
        Public Function Pozycja_Odszukaj_By_Stawka(stawka As String) As Integer
            If Pozycje Is Nothing Then Return -1
            For i As Integer = 0 To Pozycje.Length - 1
                Select Case stawka.Trim.ToUpper
                    Case "ZW" : If Pozycje(i).StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.ZW Then Return i
                    Case "NP" : If Pozycje(i).StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.NP Then Return i
                    Case Else
                        If Pozycje(i).StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalny AndAlso
                                Pozycje(i).StawkaVAT = CDbl(stawka.Trim.Replace(".", ",")) Then Return i
                End Select
            Next
            Return -1
        End Function
    End Class

    Public Class Podmiot_Class
        Public Kod As String = ""
        Public Nazwa1 As String = ""
        Public Nazwa2 As String = ""
        Public Nazwa3 As String = ""
        Public NIP_Kraj As String = ""
        Public NIP As String = ""
        Public Adres As New Adres_Class

        ''' <summary>Splits the name at spaces into lines of at most 50 characters; the rest goes to Nazwa3.</summary>
        Public Sub Nazwa_rozbij_na_123(nazwa As String)
            Dim linie() As String = {"", "", ""}
            Dim i As Integer = 0
            For Each slowo As String In nazwa.Split(" "c)
                If i < 2 AndAlso linie(i) <> "" AndAlso (linie(i) & " " & slowo).Length > 50 Then i += 1
                linie(i) = (linie(i) & " " & slowo).Trim
            Next
            Nazwa1 = linie(0) : Nazwa2 = linie(1) : Nazwa3 = linie(2)
        End Sub

        ''' <summary>"PL5260250274" gives the prefix "PL" and the NIP "5260250274".</summary>
        Public Sub NIP_rozbij_na_NIP_i_kraj(tekst As String)
            If tekst.Length >= 2 AndAlso Char.IsLetter(tekst(0)) AndAlso Char.IsLetter(tekst(1)) Then
                NIP_Kraj = tekst.Substring(0, 2).ToUpper
                NIP = tekst.Substring(2).Trim
            Else
                NIP_Kraj = ""
                NIP = tekst
            End If
        End Sub
    End Class

    Public Class Adres_Class
        Public Kraj As String = ""
        Public Ulica As String = ""
        Public Miasto As String = ""
        Public KodPocztowy As String = ""
    End Class

End Module
