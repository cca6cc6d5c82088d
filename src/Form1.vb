''' <summary>The main window: the grid of read documents, the choice of one file or a folder, and the buttons.</summary>
Public Class Form1
    Inherits Form

    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents Button_WczytajXML As Button
    Public WithEvents Button_Zapisz As Button

    Public Sub New()
        InitializeComponent()
        ' Must come after InitializeComponent, which creates DataGridView1; before that call the
        ' field is still Nothing.
        JKDGV = New JK_Bibliotekax_4.JKDGV_Class(DataGridView1)
    End Sub

    Private Sub InitializeComponent()
        DataGridView1 = New DataGridView With {.Location = New Point(12, 41), .Size = New Size(760, 408),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True}
        CheckBox1 = New CheckBox With {.Location = New Point(12, 12), .AutoSize = True, .Text = "Wszystkie pliki XML z katalogu"}
        Button_WczytajXML = New Button With {.Location = New Point(240, 8), .Size = New Size(120, 27), .Text = "Wczytaj XML"}
        Button_Zapisz = New Button With {.Location = New Point(372, 8), .Size = New Size(400, 27),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .Text = "Rozpocznij import", .Enabled = False}
        ClientSize = New Size(784, 461)
        Controls.AddRange({DataGridView1, CheckBox1, Button_WczytajXML, Button_Zapisz})
        Text = "Import VAT z plików XML EDI"
    End Sub

    Private Sub Button_WczytajXML_Click(sender As Object, e As EventArgs) Handles Button_WczytajXML.Click
        JK_ImportVAT_Edinet_XML(Me)
    End Sub

End Class
