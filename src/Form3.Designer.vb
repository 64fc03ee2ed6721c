Partial Class Form3
    Inherits System.Windows.Forms.Form

    Private txtNama As New TextBox()
    Private txtCallsignStasiun As New TextBox()
    Private txtCallsignOperator As New TextBox()
    Private txtGrid As New TextBox()
    Private btnSimpan As New Button()
    Private btnHapus As New Button()
    Private btnBersihkan As New Button()
    Private dgvKegiatan As New DataGridView()
    Private btnBuka As New Button()
    Private btnBatal As New Button()
End Class
