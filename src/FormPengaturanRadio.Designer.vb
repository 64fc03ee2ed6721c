Partial Class FormPengaturanRadio
    Inherits System.Windows.Forms.Form

    Dim cboRadio As New ComboBox
    Dim lblCatatanRadio As New Label
    Dim cboPort As New ComboBox
    Dim btnRefresh As New Button
    Dim cboBaud As New ComboBox
    Dim cboStop As New ComboBox
    Dim txtAlamatRadio As New TextBox
    Dim txtAlamatPc As New TextBox
    Dim cboPolling As New ComboBox
    Dim chkModeIkut As New CheckBox
    Dim chkFormAtur As New CheckBox
    Dim chkAuto As New CheckBox
    Dim chkDtr As New CheckBox
    Dim chkRts As New CheckBox
    Dim btnSimpan As New Button
    Dim btnBatal As New Button
End Class
