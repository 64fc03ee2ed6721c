Partial Class FrmKirimQslku
    Inherits System.Windows.Forms.Form

    Private txtApi As New TextBox
    Private txtKey As New TextBox
    Private chkLihat As New CheckBox
    Private rdoTerpilih As New RadioButton
    Private rdoBelum As New RadioButton
    Private chkUlang As New CheckBox
    Private btnKirim As New Button
    Private lvHasil As New ListView
    Private lblStatus As New Label
    Private txtLink As New TextBox
    Private txtPesan As New TextBox
End Class
