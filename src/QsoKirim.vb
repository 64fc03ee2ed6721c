''' <summary>
''' Satu QSO yang dikirim ke QSLku (dibuat Form1.QsoKirimDariBaris); Status dan Pesan diisi
''' oleh QslkuApi.KirimSatu.
''' </summary>
Public Class QsoKirim
    Public KeCall As String = ""
    Public Band As String = ""
    Public Mode As String = ""
    Public RstSent As String = ""
    Public RstRcvd As String = ""
    Public Nama As String = ""
    Public Tanggal As String = ""   ' yyyy-MM-dd
    Public Jam As String = ""       ' HH:mm
    Public Status As String = ""    ' OK / GAGAL / DITOLAK
    Public Pesan As String = ""

    ' Kunci catatan terkirim (qslku_terkirim.txt): kegiatan, callsign, tanggal, jam, band, mode.
    Public Function Kunci(kegiatanId As Integer) As String
        Return String.Join("|", kegiatanId.ToString(), KeCall, Tanggal, Jam, Band, Mode)
    End Function
End Class
