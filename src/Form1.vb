''' <summary>
''' Builds a small window around one cl_Tapi instance. On load it fills the line list from
''' get_tapi_lines. Verbinden registers the chosen line and shows the returned text as the status.
''' Anrufen dials the typed number through the same instance.
''' </summary>
Public Class Form1
    Inherits Form

    Dim tapi As New cl_Tapi
    Dim cb_leitung As New ComboBox
    WithEvents bt_verbinden As New Button With {.Text = "Verbinden"}
    Dim lb_status As New Label With {.AutoSize = True}
    Dim tb_nummer As New TextBox
    WithEvents bt_anrufen As New Button With {.Text = "Anrufen"}

    Public Sub New()
        Text = "TAPI 4 Ticketsystem"
        Width = 600
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        panel.Controls.AddRange(New Control() {cb_leitung, bt_verbinden, lb_status, tb_nummer, bt_anrufen})
        Controls.Add(panel)
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim leitungen() As String = tapi.get_tapi_lines()
        ' AddRange would throw on a Nothing array, so the list simply stays empty then.
        If leitungen IsNot Nothing Then cb_leitung.Items.AddRange(leitungen)
    End Sub

    Private Sub bt_verbinden_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bt_verbinden.Click
        ' register_line answers with text instead of throwing: "ok" on success, otherwise an error
        ' sentence, shown as is.
        lb_status.Text = tapi.register_line(cb_leitung.Text)
    End Sub

    Private Sub bt_anrufen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bt_anrufen.Click
        tapi.CallNummer(tb_nummer.Text)
    End Sub
End Class
