<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Text = "Form1"
    End Sub

    '-- Header --'
    Private lblKegiatanNama As New Label()
    Private lblKegiatanInfo As New Label()
    Private btnGantiKegiatan As New Button()
    Private btnKeluar As New Button()

    Private lblJamUtc As New Label()
    Private lblJamLokal As New Label()

    Private picRoda As New PictureBox()

    ' INPUT AREA '
    Private txtCallsign As New TextBox()
    Private btnCariCallsign As New Button()
    Private cboBand As New ComboBox()
    Private txtFreq As New TextBox()
    Private cboMode As New ComboBox()
    Private dtpTanggal As New DateTimePicker()
    Private dtpWaktu As New DateTimePicker()
    Private txtRSTSent As New TextBox()
    Private txtRSTRcvd As New TextBox()
    Private txtNama As New TextBox()
    Private txtProvinsi As New TextBox()
    Private txtCatatan As New TextBox()
    Private btnLogQSO As New Button()
    Private btnWaktuSekarang As New Button()
    Private btnBersihkan As New Button()

    Private btnCallbook As New Button()
    Private btnKirimQsl As New Button()
    Private chkModeOffline As New CheckBox()

    Private lblRiwayat As New Label()
    Private lblSuffix As New Label()

    ' Indikator di panel radio
    Private lblRadioDot As New Label()
    Private lblRadioNama As New Label()
    Private lblRadioStatus As New Label()
    Private lblLcdFreq As New Label()
    Private lblLcdMode As New Label()
    Private btnRadio As New Button()
    Private btnRadioSetting As New Button()

    '-- Filter & Pencarian --'
    Private txtCari As New TextBox()
    Private cboFilterBand As New ComboBox()
    Private cboFilterMode As New ComboBox()
    Private btnExportAdif As New Button()
    Private btnImportAdif As New Button()
    Private btnExportCabrillo As New Button()

    '-- Tampilan tabel log --'
    Private dgvLog As New DataGridView()
    Private statusBar As New StatusStrip()

    Private lblKoneksi As New ToolStripStatusLabel()
    Private lblStatus As New ToolStripStatusLabel()
    Private lblTotalQsoNilai As New ToolStripStatusLabel()
    Private lblCallsignUnikNilai As New ToolStripStatusLabel()
    Private lblBandUnikNilai As New ToolStripStatusLabel()
    Private lblFooter As New ToolStripStatusLabel()

End Class
