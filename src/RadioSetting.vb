' Holds the serial radio-control settings and reads and writes them as Key=Value lines in
' radio.cfg, with PresetRadio giving fixed per-model values. Muat builds a RadioSetting from its
' defaults and overwrites each field whose key it finds. Simpan writes every field back in the
' same key format, so a saved file loads back to the same values. Both go through PathFile, and
' both swallow every exception. PresetRadio.Cari looks up a preset by name and falls back to the
' first entry when no name matches.
Imports System.IO

''' <summary>
''' Konfigurasi kontrol radio: jenis radio, protokol, dan port serial.
''' POLA: pengguna memilih nama radio; aplikasi mengisi port + baud
''' (otomatis, bisa diubah manual). Jenis radio umum dibakukan di <see cref="PresetRadio"/>.
''' Disimpan ke %AppData%\SYRENIXLogger\radio.cfg.
''' </summary>
Public Class RadioSetting
    ''' <summary>Jenis radio (label bebas yang dipilih pengguna, mis. "Icom IC-718", "FT-450").</summary>
    Public Property NamaRadio As String = "Icom IC-718"
    ''' <summary>
    ''' The defaults for name, protocol, baud and CI-V address are the same as the first entry of
    ''' PresetRadio.Daftar.
    ''' </summary>
    Public Property Protokol As ProtokolRadio = ProtokolRadio.IcomCiv
    ''' <summary>Nama port serial (COM3, dst.). Dipilih dari port terdeteksi / manual.</summary>
    Public Property PortName As String = ""
    Public Property BaudRate As Integer = 9600
    ''' <summary>1 atau 2 stop bit.</summary>
    Public Property StopBit As Integer = 1
    ''' <summary>Banyaknya digit frekuensi yang dibaca dari radio.</summary>
    Public Property DigitFrek As Integer = 8
    ' — Khusus Icom CI-V:
    Public Property AlamatRadio As Byte = &H5E
    Public Property AlamatPc As Byte = &HE0
    Public Property PollingMs As Integer = 500
    ' — Opsi:
    ''' <summary>Mode mengikuti mode radio.</summary>
    Public Property ModeIkutRadio As Boolean = True
    ''' <summary>Tampilkan kolom frekuensi/mode di form.</summary>
    Public Property FormAturRadio As Boolean = True
    ''' <summary>Buka/sambungkan otomatis radio terpilih saat aplikasi dimulai.</summary>
    Public Property AutoConnect As Boolean = False
    ' — Jalur kendali fisik (DTR/RTS).
    Public Property Dtr As Boolean = False
    Public Property Rts As Boolean = False

    ' — Penyimpanan
    Private Shared Function PathFile() As String
        ' CreateDirectory does nothing if the folder exists, so both reading and writing can call
        ' this each time.
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SYRENIXLogger")
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, "radio.cfg")
    End Function

    ''' <summary>
    ''' An exception partway through stops parsing and returns the object as filled so far, with the
    ''' remaining fields at their defaults.
    ''' </summary>
    Public Shared Function Muat() As RadioSetting
        Dim s As New RadioSetting()
        Try
            Dim f As String = PathFile()
            ' With no file yet, the caller gets plain defaults.
            If Not File.Exists(f) Then Return s
            For Each baris As String In File.ReadAllLines(f)
                Dim i As Integer = baris.IndexOf("="c)
                ' This skips lines with no '=' and lines that start with '='. Only the first '='
                ' splits, so a value may itself contain '='. Unknown keys are ignored, and a
                ' repeated key keeps its last value.
                If i <= 0 Then Continue For
                Dim k As String = baris.Substring(0, i).Trim()
                Dim v As String = baris.Substring(i + 1).Trim()
                Select Case k
                    Case "Radio" : s.NamaRadio = v
                    ' Zero is accepted here while negative or non-numeric text gives 0. The number
                    ' is cast to the enum without a range check.
                    Case "Protokol" : s.Protokol = CType(AmbilInt(v, 0, True), ProtokolRadio)
                    Case "Port" : s.PortName = v
                    Case "Baud" : s.BaudRate = AmbilInt(v, 9600)
                    ' Any value other than 2 becomes 1, so "3" or "abc" both give 1.
                    Case "StopBit" : s.StopBit = If(AmbilInt(v, 1) = 2, 2, 1)
                    Case "DigitFrek" : s.DigitFrek = AmbilInt(v, 8)
                    Case "AlamatRadio" : s.AlamatRadio = AmbilHex(v, &H5E)
                    Case "AlamatPc" : s.AlamatPc = AmbilHex(v, &HE0)
                    Case "Polling" : s.PollingMs = AmbilInt(v, 500)
                    ' Only the exact text "1" counts as true, so "true" or "yes" read as False.
                    Case "ModeIkutRadio" : s.ModeIkutRadio = (v = "1")
                    Case "FormAturRadio" : s.FormAturRadio = (v = "1")
                    Case "AutoConnect" : s.AutoConnect = (v = "1")
                    Case "Dtr" : s.Dtr = (v = "1")
                    Case "Rts" : s.Rts = (v = "1")
                End Select
            Next
        Catch
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Rewrites the whole file every time. A failed write is swallowed, so the caller gets no sign
    ''' that saving failed.
    ''' </summary>
    Public Sub Simpan()
        Try
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("Radio=" & NamaRadio)
            sb.AppendLine("Protokol=" & CInt(Protokol).ToString())
            sb.AppendLine("Port=" & PortName)
            sb.AppendLine("Baud=" & BaudRate.ToString())
            sb.AppendLine("StopBit=" & StopBit.ToString())
            sb.AppendLine("DigitFrek=" & DigitFrek.ToString())
            ' Written as two hex digits without a prefix, the format AmbilHex expects when
            ' reading; 0x5E is stored as "5E".
            sb.AppendLine("AlamatRadio=" & AlamatRadio.ToString("X2"))
            sb.AppendLine("AlamatPc=" & AlamatPc.ToString("X2"))
            sb.AppendLine("Polling=" & PollingMs.ToString())
            sb.AppendLine("ModeIkutRadio=" & If(ModeIkutRadio, "1", "0"))
            sb.AppendLine("FormAturRadio=" & If(FormAturRadio, "1", "0"))
            sb.AppendLine("AutoConnect=" & If(AutoConnect, "1", "0"))
            sb.AppendLine("Dtr=" & If(Dtr, "1", "0"))
            sb.AppendLine("Rts=" & If(Rts, "1", "0"))
            File.WriteAllText(PathFile(), sb.ToString())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the default for text that is not an integer and for values ≤ 0, unless bolehNol lets
    ''' 0 through. For example, "Baud=0" loads as 9600.
    ''' </summary>
    Private Shared Function AmbilInt(v As String, bawaan As Integer, Optional bolehNol As Boolean = False) As Integer
        Dim n As Integer
        If Integer.TryParse(v, n) AndAlso (n > 0 OrElse (bolehNol AndAlso n = 0)) Then Return n
        Return bawaan
    End Function
    Public Shared Function AmbilHex(v As String, bawaan As Byte) As Byte
        Dim b As Byte
        ' HexNumber accepts no "0x" prefix, so "0x5E" falls back to the default. "1FF" overflows
        ' Byte and falls back too.
        If Byte.TryParse(v.Trim(), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, b) Then Return b
        Return bawaan
    End Function
End Class

''' <summary>Preset jenis radio: pengguna cukup memilih nama, aplikasi mengisi baud, port, parameter otomatis.</summary>
Public Class PresetRadio
    Public Nama As String
    Public Protokol As ProtokolRadio
    Public Baud As Integer
    Public AlamatCiv As Byte
    Public StopBit As Integer
    Public DigitFrek As Integer
    Public Dtr As Boolean
    Public Rts As Boolean
    Public Catatan As String

    ''' <summary>
    ''' CByte throws when alamat is outside 0–255. Presets for non-Icom protocols pass 0 as the CI-V
    ''' address.
    ''' </summary>
    Public Sub New(nama As String, protokol As ProtokolRadio, baud As Integer, alamat As Integer, stopBit As Integer, digitFrek As Integer, dtr As Boolean, rts As Boolean, catatan As String)
        Me.Nama = nama : Me.Protokol = protokol : Me.Baud = baud : Me.AlamatCiv = CByte(alamat)
        Me.StopBit = stopBit : Me.DigitFrek = digitFrek : Me.Dtr = dtr : Me.Rts = rts : Me.Catatan = catatan
    End Sub

    ''' <summary>
    ''' A list control that shows these objects displays the model name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Nama
    End Function

    ''' <summary>
    ''' Icom entries pass 0 for the digit count, while the Yaesu entries use 8 or 9 and the
    ''' Kenwood-protocol entries use 11. The Yaesu entries use 2 stop bits and the others use 1.
    ''' </summary>
    Public Shared ReadOnly Daftar As PresetRadio() = {
        New PresetRadio("Icom IC-718", ProtokolRadio.IcomCiv, 9600, &H5E, 1, 0, False, False, "Kabel CI-V ke jack REMOTE. Menu radio: CI-V Address 5E, CI-V Baud 9600 (atau Auto)."),
        New PresetRadio("Icom IC-7300", ProtokolRadio.IcomCiv, 115200, &H94, 1, 0, False, False, "Kabel USB. Menu: SET > Connectors > CI-V: USB Baud Rate, CI-V Address 94."),
        New PresetRadio("Icom IC-7100", ProtokolRadio.IcomCiv, 19200, &H88, 1, 0, False, False, "Kabel USB. Menu: CI-V Baud Rate & CI-V Address 88."),
        New PresetRadio("Icom IC-706MKIIG", ProtokolRadio.IcomCiv, 9600, &H58, 1, 0, False, False, "Kabel CI-V ke jack REMOTE. CI-V Address 58."),
        New PresetRadio("Icom IC-7000", ProtokolRadio.IcomCiv, 9600, &H70, 1, 0, False, False, "Kabel CI-V ke jack REMOTE. CI-V Address 70."),
        New PresetRadio("Icom lainnya (CI-V)", ProtokolRadio.IcomCiv, 9600, &H5E, 1, 0, False, False, "Isi Alamat Radio sesuai menu CI-V Address di radio."),
        New PresetRadio("Yaesu FT-450 / FT-450D", ProtokolRadio.YaesuCat, 4800, 0, 2, 8, True, True, "Kabel CAT (CT-62 / USB-serial). Menu radio: CAT RATE = baud rate di sini, CAT RTS = ON."),
        New PresetRadio("Yaesu FT-950 / FT-2000 / FTDX-3000", ProtokolRadio.YaesuCat, 4800, 0, 2, 8, True, True, "Menu radio: CAT RATE = baud rate di sini, CAT RTS = ON."),
        New PresetRadio("Yaesu FT-891 / FT-991A / FT-710 / FTDX-10", ProtokolRadio.YaesuCat, 4800, 0, 2, 9, True, True, "Kabel USB (pilih port 'Enhanced' / 'Standard' sesuai radio). Menu: CAT RATE, CAT RTS."),
        New PresetRadio("Kenwood TS-480 / TS-590 / TS-2000", ProtokolRadio.Kenwood, 9600, 0, 1, 11, True, True, "Menu radio: COM port speed = baud rate di sini."),
        New PresetRadio("Elecraft K3 / KX3 / KX2", ProtokolRadio.Kenwood, 38400, 0, 1, 11, False, False, "Menu radio: RS232 = baud rate di sini.")}

    ''' <summary>
    ''' The match ignores case and is ordinal, so "icom ic-7300" finds the IC-7300 entry.
    ''' </summary>
    Public Shared Function Cari(nama As String) As PresetRadio
        For Each p In Daftar
            If String.Equals(p.Nama, nama, StringComparison.OrdinalIgnoreCase) Then Return p
        Next
        ' An unknown or empty name gets the first entry (Icom IC-718), not Nothing, so callers
        ' never receive a null preset.
        Return Daftar(0)
    End Function
End Class
