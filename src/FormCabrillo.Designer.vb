Partial Class FormCabrillo
    Inherits System.Windows.Forms.Form

    Private txtContest As New TextBox()
    Private cboOperator As New ComboBox(), cboBand As New ComboBox(), cboMode As New ComboBox(), cboPower As New ComboBox()
    Private rdoNomorUrut As New RadioButton(), rdoTetap As New RadioButton()
    Private txtExchKirim As New TextBox(), cboExchTerima As New ComboBox()
    Private txtNama As New TextBox(), txtAlamat As New TextBox(), txtEmail As New TextBox()
End Class
