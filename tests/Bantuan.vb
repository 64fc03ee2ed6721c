Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Bantuan uji: membuka form program seperti pengguna, menjawab dialog modal yang muncul
''' (pesan, pemilih kegiatan, dialog file), dan membaca anggota privat form.
''' </summary>
Module Bantuan
    Private sudahSiap As Boolean = False
    Public ReadOnly FolderUji As String = Path.Combine(Path.GetTempPath(), "logbook-uji")
    Public Const ALAMAT_STANDIN As String = "http://127.0.0.1:18765/"
    Public Server As StandIn.ServerStandIn
    Private Const SEMUA As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public

    ' Sekali per proses: database baru dan folder pengaturan (radio.cfg, qslku.cfg) sementara.
    Sub Siapkan()
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        If sudahSiap Then Return
        sudahSiap = True
        If Directory.Exists(FolderUji) Then Directory.Delete(FolderUji, True)
        Directory.CreateDirectory(FolderUji)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", FolderUji)
        File.Delete(Database.DbPath)
        Database.InitializeDatabase()
        Server = New StandIn.ServerStandIn(ALAMAT_STANDIN)
        Server.Mulai()
    End Sub

    Function Ambil(Of T)(obj As Object, nama As String) As T
        Return CType(obj.GetType().GetField(nama, SEMUA).GetValue(obj), T)
    End Function

    Function Panggil(obj As Object, nama As String, ParamArray args() As Object) As Object
        Return obj.GetType().GetMethod(nama, SEMUA).Invoke(obj, args)
    End Function

    Sub Klik(obj As Object, tombol As String)
        Ambil(Of Button)(obj, tombol).PerformClick()
    End Sub

    Sub Isi(obj As Object, kotak As String, teks As String)
        Ambil(Of Control)(obj, kotak).Text = teks
    End Sub

    ' Pompa pesan Windows sampai kondisi terpenuhi (handler Async lanjut lewat antrean pesan).
    Function Pompa(kondisi As Func(Of Boolean), Optional ms As Integer = 8000) As Boolean
        Dim batas = DateTime.Now.AddMilliseconds(ms)
        Do Until kondisi() OrElse DateTime.Now > batas
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return kondisi()
    End Function

    Sub Tunggu(kondisi As Func(Of Boolean), Optional ms As Integer = 8000)
        Assert.True(Pompa(kondisi, ms), "waktu habis menunggu")
    End Sub

    ' Isi pesan sebuah MessageBox (kosong untuk form lain).
    Function TeksPesan(f As Form) As String
        Dim fi = f.GetType().GetField("msgbox_text", SEMUA)
        Return If(fi Is Nothing, "", CStr(fi.GetValue(f)))
    End Function

    ''' <summary>
    ''' Menjalankan kerja; setiap dialog modal yang muncul dijawab berurutan oleh jawaban, lewat
    ''' BeginInvoke agar dialog bersarang juga bisa dijawab. Dialog tanpa jawaban ditutup dan
    ''' membuat uji gagal. Mengembalikan "judul: isi" tiap dialog.
    ''' </summary>
    Function DenganDialog(kerja As Action, ParamArray jawaban() As Action(Of Form)) As List(Of String)
        Dim dilihat As New List(Of String)
        Dim sudah As New HashSet(Of Form)
        Using tm As New Windows.Forms.Timer() With {.Interval = 50}
            AddHandler tm.Tick, Sub()
                                    For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                        If Not f.Modal OrElse Not f.Visible OrElse Not sudah.Add(f) Then Continue For
                                        Dim i = dilihat.Count
                                        dilihat.Add(f.Text & ": " & TeksPesan(f))
                                        Dim j As Action(Of Form) = If(i < jawaban.Length, jawaban(i), Sub(d) d.Close())
                                        f.BeginInvoke(New Action(Sub() j(f)))
                                    Next
                                End Sub
            tm.Start()
            kerja()
            Tunggu(Function() dilihat.Count >= jawaban.Length AndAlso
                       Not Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Modal AndAlso f.Visible))
        End Using
        Assert.Equal(jawaban.Length, dilihat.Count)
        Return dilihat
    End Function

    ' Jawaban: tekan tombol dengan teks itu (MessageBox: Yes / No / OK).
    Function Tekan(teks As String) As Action(Of Form)
        Return Sub(f) CariKontrol(Of Button)(f).First(Function(b) b.Text = teks).PerformClick()
    End Function

    ' Jawaban untuk dialog Open/Save: ketik nama file lalu tekan tombolnya.
    Function PilihFile(jalur As String) As Action(Of Form)
        Return Sub(f)
                   CariKontrol(Of ComboBox)(f).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = jalur
                   CariKontrol(Of Button)(f).First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
               End Sub
    End Function

    Function CariKontrol(Of T As Control)(induk As Control) As List(Of T)
        Dim hasil As New List(Of T)
        For Each c As Control In induk.Controls
            If TypeOf c Is T Then hasil.Add(CType(c, T))
            hasil.AddRange(CariKontrol(Of T)(c))
        Next
        Return hasil
    End Function

    ' Di pemilih kegiatan (Form3): buat kegiatan baru lalu buka.
    Function BuatDanBuka(nama As String, Optional stasiun As String = "YB1ABC") As Action(Of Form)
        Return Sub(d)
                   Isi(d, "txtNama", nama) : Isi(d, "txtCallsignStasiun", stasiun)
                   Isi(d, "txtCallsignOperator", "YD1OPR") : Isi(d, "txtGrid", "OI33")
                   Klik(d, "btnSimpan")
                   PilihBaris(Ambil(Of DataGridView)(d, "dgvKegiatan"), 0)
                   Klik(d, "btnBuka")
               End Sub
    End Function

    Sub PilihBaris(dgv As DataGridView, i As Integer)
        dgv.CurrentCell = dgv.Rows(i).Cells(dgv.Columns.Cast(Of DataGridViewColumn)().First(Function(c) c.Visible).Index)
        dgv.ClearSelection()
        dgv.Rows(i).Selected = True
    End Sub

    ' Jendela log dibuka seperti saat program mulai, dengan kegiatan baru bernama nama.
    Function BukaLog(nama As String) As Form1
        Siapkan()
        Dim f As New Form1()
        DenganDialog(Sub() f.Show(), BuatDanBuka(nama))
        Return f
    End Function

    ' Catat satu QSO lewat kotak input dan tombol "+ Log QSO".
    Sub LogQso(f As Form1, callsign As String, Optional band As String = "40M", Optional mode As String = "SSB")
        Isi(f, "txtCallsign", callsign)
        Ambil(Of ComboBox)(f, "cboBand").SelectedItem = band
        Ambil(Of ComboBox)(f, "cboMode").SelectedItem = mode
        Klik(f, "btnLogQSO")
    End Sub

    Function Grid(f As Form1) As DataGridView
        Return Ambil(Of DataGridView)(f, "dgvLog")
    End Function
End Module
