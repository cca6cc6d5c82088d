' Stands in for the maker's JK_Bibliotekax_4 library, which is not to be had: the grid helper that
' shows an array of objects in a DataGridView.
Public Class JKDGV_Class

    Private ReadOnly DGV As DataGridView
    Private Tabela As New DataTable

    Public Sub New(dgv As DataGridView)
        Me.DGV = dgv
    End Sub

    ''' <summary>
    ''' Fills the grid with one row per element of dane and one column per public field,
    ''' objects and arrays spread into columns named by path (Podmiot.Nazwa1, Pozycje(0).Netto).
    ''' With czyDane False the grid is emptied. The third parameter has no effect in this stand-in.
    ''' </summary>
    Public Sub Odswiez_DGV(czyDane As Boolean, dane As IEnumerable, zachowajUklad As Boolean)
        Tabela = New DataTable
        If czyDane Then
            For Each element As Object In dane
                Dim wiersz As New Dictionary(Of String, Object)
                Rozloz("", element, wiersz)
                For Each p In wiersz
                    If Not Tabela.Columns.Contains(p.Key) Then
                        Tabela.Columns.Add(p.Key, If(p.Value Is Nothing, GetType(String), p.Value.GetType))
                    End If
                Next
                Dim r As DataRow = Tabela.NewRow
                For Each p In wiersz
                    r(p.Key) = If(p.Value, DBNull.Value)
                Next
                Tabela.Rows.Add(r)
            Next
        End If
        DGV.DataSource = Tabela.DefaultView
    End Sub

    Public Sub Usun_Filtry_DGV()
        Tabela.DefaultView.RowFilter = ""
    End Sub

    Private Sub Rozloz(sciezka As String, wartosc As Object, wiersz As Dictionary(Of String, Object))
        If wartosc Is Nothing OrElse TypeOf wartosc Is String OrElse TypeOf wartosc Is Date OrElse
                wartosc.GetType.IsPrimitive Then
            wiersz(sciezka) = wartosc
        ElseIf wartosc.GetType.IsEnum Then
            wiersz(sciezka) = wartosc.ToString
        ElseIf TypeOf wartosc Is Array Then
            Dim i As Integer = 0
            For Each element As Object In CType(wartosc, Array)
                Rozloz(sciezka & "(" & i & ")", element, wiersz)
                i += 1
            Next
        Else
            Dim przedrostek As String = If(sciezka = "", "", sciezka & ".")
            For Each pole In wartosc.GetType.GetFields
                Rozloz(przedrostek & pole.Name, pole.GetValue(wartosc), wiersz)
            Next
        End If
    End Sub

End Class
