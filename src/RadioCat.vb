' Controls a radio over a serial port, using either Icom CI-V binary frames or
' semicolon-terminated text commands, and turns the radio's replies into events. Buka sets the
' protocol, the addresses and the frequency digit width before it opens the port. Incoming bytes
' come from DataReceived or BacaManual and are read under kunciBaca. They are appended to a shared
' buffer under kunci and split into complete frames or messages, which are handled after that lock
' is released. The handlers raise FrekuensiDiterima and ModeDiterima and update the timestamp and
' counter properties. SiapkanUji sets the same parameters without a port, so ProsesByte can be fed
' bytes directly.
Imports System.IO.Ports

Public Class RadioCat
    Private port As SerialPort
    ''' <summary>
    ''' Holds received bytes that do not yet form a complete frame or message. Every access is made
    ''' under kunci.
    ''' </summary>
    Private ReadOnly buffer As New List(Of Byte)
    Private ReadOnly kunci As New Object
    ''' <summary>
    ''' Serializes reads from the port, separately from kunci, which guards only the buffer.
    ''' </summary>
    Private ReadOnly kunciBaca As New Object
    Private protokol As ProtokolRadio
    Private alamatRadio As Byte
    Private alamatPc As Byte
    ''' <summary>
    ''' Width that outgoing text frequencies are zero-padded to. Buka and SiapkanUji set it, and
    ''' each accepted FA reply replaces it with that reply's digit count.
    ''' </summary>
    Private digitFrek As Integer = 8

    Public Event FrekuensiDiterima(hz As Long)
    Public Event ModeDiterima(kode As Byte)

    ''' <summary>
    ''' Buka resets every diagnostic property. TerakhirRespon marks valid radio replies,
    ''' TerakhirByte any received byte, and TerakhirEcho CI-V frames whose source is the PC address.
    ''' </summary>
    Public Property TerakhirRespon As DateTime = DateTime.MinValue
    Public Property TerakhirByte As DateTime = DateTime.MinValue
    Public Property TerakhirEcho As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Last CI-V source address seen that is not the radio, the PC, 00 or E0.
    ''' </summary>
    Public Property AlamatLainTerlihat As Byte = 0
    Public Property TerakhirDitolak As DateTime = DateTime.MinValue
    Public Property JumlahByte As Long = 0
    Public Property JumlahByteKirim As Long = 0
    ''' <summary>
    ''' Message of the last failed write; the next successful write clears it.
    ''' </summary>
    Public Property ErrorTerakhir As String = ""

    Public ReadOnly Property Terbuka As Boolean
        Get
            Return port IsNot Nothing AndAlso port.IsOpen
        End Get
    End Property

    Public Sub Buka(s As RadioSetting)
        ' Detaches and disposes any previous port before a new one replaces it.
        Tutup()
        protokol = s.Protokol
        alamatRadio = s.AlamatRadio
        alamatPc = s.AlamatPc
        ' A DigitFrek of zero or less picks a default: 11 for Kenwood and 8 otherwise, so 14074000
        ' Hz is sent as FA00014074000; to a Kenwood radio.
        digitFrek = If(s.DigitFrek > 0, s.DigitFrek, If(protokol = ProtokolRadio.Kenwood, 11, 8))
        Dim p As New SerialPort(s.PortName, s.BaudRate, Parity.None, 8,
            If(s.StopBit = 2, StopBits.Two, StopBits.One))
        p.Handshake = Handshake.None
        p.DtrEnable = s.Dtr
        p.RtsEnable = s.Rts
        p.ReadTimeout = 500
        p.WriteTimeout = 500
        ' The handler is attached before Open. If Open throws, the handler is detached, the port
        ' is disposed and the exception is rethrown, so the port field stays Nothing.
        AddHandler p.DataReceived, AddressOf Port_DataReceived
        Try
            p.Open()
        Catch
            RemoveHandler p.DataReceived, AddressOf Port_DataReceived
            p.Dispose()
            Throw
        End Try
        SyncLock kunci
            buffer.Clear()
        End SyncLock
        TerakhirRespon = DateTime.MinValue
        TerakhirByte = DateTime.MinValue
        TerakhirEcho = DateTime.MinValue
        TerakhirDitolak = DateTime.MinValue
        AlamatLainTerlihat = 0
        JumlahByte = 0
        JumlahByteKirim = 0
        ErrorTerakhir = ""
        ' Drops bytes queued before this session; a failure here is ignored.
        Try
            p.DiscardInBuffer()
        Catch
        End Try
        ' Published last, so KirimByte and BacaManual only ever see a fully configured, open port.
        port = p
    End Sub

    Public Sub Tutup()
        Dim p = port
        ' The field is cleared before closing, so concurrent senders see Nothing and skip the
        ' write; a second call returns at once.
        port = Nothing
        If p Is Nothing Then Exit Sub
        Try
            RemoveHandler p.DataReceived, AddressOf Port_DataReceived
            If p.IsOpen Then p.Close()
        Catch
        End Try
        Try
            p.Dispose()
        Catch
        End Try
    End Sub

    ' ---- kirim perintah ----
    Public Sub MintaFrekuensi()
        ' CI-V uses command 03 with no data; every other protocol asks with FA;.
        Select Case protokol
            Case ProtokolRadio.IcomCiv
                KirimCiv(&H3, Nothing)
            Case Else
                KirimTeks("FA;")
        End Select
    End Sub

    Public Sub MintaMode()
        Select Case protokol
            Case ProtokolRadio.IcomCiv
                KirimCiv(&H4, Nothing)
            Case ProtokolRadio.YaesuCat
                KirimTeks("MD0;")
            Case Else
                KirimTeks("MD;")
        End Select
    End Sub

    ''' <summary>
    ''' Non-positive values are ignored. For text protocols, a value with more digits than digitFrek
    ''' is not sent rather than being truncated: with width 8, 14074000 becomes FA14074000; but
    ''' 144000000 is dropped.
    ''' </summary>
    Public Sub SetFrekuensi(hz As Long)
        If hz <= 0 Then Exit Sub
        If protokol = ProtokolRadio.IcomCiv Then
            KirimCiv(&H5, KeBcd(hz))
        Else
            Dim s = hz.ToString(Globalization.CultureInfo.InvariantCulture)
            If s.Length > digitFrek Then Exit Sub
            KirimTeks("FA" & s.PadLeft(digitFrek, "0"c) & ";")
        End If
    End Sub

    ''' <summary>
    ''' CI-V sends the mode code byte unchanged; text protocols translate it, and codes with no
    ''' translation, such as 6, send nothing.
    ''' </summary>
    Public Sub SetMode(kode As Byte)
        Select Case protokol
            Case ProtokolRadio.IcomCiv
                KirimCiv(&H6, New Byte() {kode})
            Case ProtokolRadio.YaesuCat
                Dim t = YaesuDariKode(kode)
                If t <> "" Then KirimTeks("MD0" & t & ";")
            Case Else
                Dim t = KenwoodDariKode(kode)
                If t <> "" Then KirimTeks("MD" & t & ";")
        End Select
    End Sub

    ''' <summary>
    ''' Builds FE FE, radio address, PC address, command, optional data, FD; with radio 94 and PC
    ''' E0, a frequency query is FE FE 94 E0 03 FD.
    ''' </summary>
    Private Sub KirimCiv(cmd As Byte, data As Byte())
        Dim list As New List(Of Byte)
        list.Add(&HFE) : list.Add(&HFE)
        list.Add(alamatRadio) : list.Add(alamatPc)
        list.Add(cmd)
        If data IsNot Nothing Then list.AddRange(data)
        list.Add(&HFD)
        KirimByte(list.ToArray())
    End Sub

    Private Sub KirimTeks(perintah As String)
        KirimByte(System.Text.Encoding.ASCII.GetBytes(perintah))
    End Sub

    Private Sub KirimByte(data As Byte())
        ' Works on a local copy of the port because Tutup may clear the field concurrently. Write
        ' errors are stored rather than thrown, and bytes are counted only on success.
        Dim p = port
        If p Is Nothing OrElse Not p.IsOpen Then Exit Sub
        Try
            p.Write(data, 0, data.Length)
            JumlahByteKirim += data.Length
            ErrorTerakhir = ""
        Catch ex As Exception
            ErrorTerakhir = ex.Message
        End Try
    End Sub

    ' ---- konversi ----
    Public Shared Function KeBcd(hz As Long) As Byte()
        Dim hasil(4) As Byte
        Dim sisa = hz
        For i = 0 To 4
            Dim p As Integer = CInt(sisa Mod 100)
            sisa \= 100
            hasil(i) = CByte((p \ 10 << 4) Or (p Mod 10))
        Next
        Return hasil
    End Function

    ''' <summary>
    ''' Reads jumlah bytes backwards from the highest pair, so 00 40 07 14 00 gives 14074000. Any
    ''' nibble above 9 returns -1.
    ''' </summary>
    Public Shared Function DariBcd(data As Byte(), mulai As Integer, jumlah As Integer) As Long
        Dim nilai As Long = 0
        For i = mulai + jumlah - 1 To mulai Step -1
            Dim tinggi As Integer = (data(i) >> 4) And &HF
            Dim rendah As Integer = data(i) And &HF
            If tinggi > 9 OrElse rendah > 9 Then Return -1
            nilai = nilai * 100 + tinggi * 10 + rendah
        Next
        Return nilai
    End Function

    ''' <summary>
    ''' All three protocols use these codes as their common internal mode numbering.
    ''' </summary>
    Public Shared Function NamaMode(kode As Byte) As String
        Select Case kode
            Case &H0 : Return "LSB"
            Case &H1 : Return "USB"
            Case &H2 : Return "AM"
            Case &H3 : Return "CW"
            Case &H4 : Return "RTTY"
            Case &H5 : Return "FM"
            Case &H6 : Return "WFM"
            Case &H7 : Return "CW-R"
            Case &H8 : Return "RTTY-R"
            Case Else : Return "?"
        End Select
    End Function

    ''' <summary>
    ''' Case-insensitive, and several characters fold to one code, so it is not the exact inverse of
    ''' YaesuDariKode: C reads as 1, but 1 is sent as 2.
    ''' </summary>
    Public Shared Function KodeDariYaesu(c As Char) As Integer
        Select Case Char.ToUpperInvariant(c)
            Case "1"c, "8"c : Return 0
            Case "2"c, "C"c : Return 1
            Case "3"c : Return 3
            Case "4"c, "A"c, "B"c, "E"c : Return 5
            Case "5"c, "D"c : Return 2
            Case "6"c : Return 4
            Case "7"c : Return 7
            Case "9"c : Return 8
            Case Else : Return -1
        End Select
    End Function

    Public Shared Function YaesuDariKode(kode As Byte) As String
        Select Case kode
            Case 0 : Return "1"
            Case 1 : Return "2"
            Case 2 : Return "5"
            Case 3 : Return "3"
            Case 4 : Return "6"
            Case 5 : Return "4"
            Case 7 : Return "7"
            Case 8 : Return "9"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Case-sensitive. 8 and code 6 have no mapping in either direction.
    ''' </summary>
    Public Shared Function KodeDariKenwood(c As Char) As Integer
        Select Case c
            Case "1"c : Return 0
            Case "2"c : Return 1
            Case "3"c : Return 3
            Case "4"c : Return 5
            Case "5"c : Return 2
            Case "6"c : Return 4
            Case "7"c : Return 7
            Case "9"c : Return 8
            Case Else : Return -1
        End Select
    End Function

    Public Shared Function KenwoodDariKode(kode As Byte) As String
        Select Case kode
            Case 0 : Return "1"
            Case 1 : Return "2"
            Case 2 : Return "5"
            Case 3 : Return "3"
            Case 4 : Return "6"
            Case 5 : Return "4"
            Case 7 : Return "7"
            Case 8 : Return "9"
            Case Else : Return ""
        End Select
    End Function

    ' ---- penerimaan data ----
    Private Sub Port_DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        ' Reads from the port that raised the event rather than the current field.
        BacaTersedia(TryCast(sender, SerialPort))
    End Sub

    ' baca langsung
    Public Sub BacaManual()
        BacaTersedia(port)
    End Sub

    Private Sub BacaTersedia(p As SerialPort)
        If p Is Nothing Then Exit Sub
        Dim n As Integer
        Dim data As Byte() = Nothing
        ' The event thread and BacaManual can both read; this lock keeps one reader at a time and
        ' holds until the chunk is counted and parsed, so chunks reach the buffer in read order.
        SyncLock kunciBaca
            Try
                ' Tutup may close the port concurrently, so the open check and the read share one
                ' Try, and any exception quietly abandons this read.
                If Not p.IsOpen Then Exit Sub
                Dim ada = p.BytesToRead
                If ada <= 0 Then Exit Sub
                data = New Byte(ada - 1) {}
                n = p.Read(data, 0, ada)
            Catch
                Exit Sub
            End Try
            If n <= 0 Then Exit Sub
            TerakhirByte = DateTime.Now
            JumlahByte += n
            ProsesByte(data, n)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Holds kunci only while buffering and splitting, so the events are raised without that lock
    ''' held. It is public so bytes can be injected after SiapkanUji.
    ''' </summary>
    Public Sub ProsesByte(data As Byte(), jumlah As Integer)
        If protokol = ProtokolRadio.IcomCiv Then
            Dim frame As New List(Of Byte())
            SyncLock kunci
                For i = 0 To jumlah - 1
                    buffer.Add(data(i))
                Next
                AmbilFrameCiv(frame)
            End SyncLock
            For Each f In frame
                ProsesFrameCiv(f)
            Next
        Else
            Dim teks As New List(Of String)
            SyncLock kunci
                For i = 0 To jumlah - 1
                    buffer.Add(data(i))
                Next
                AmbilPesanTeks(teks)
            End SyncLock
            For Each m In teks
                ProsesPesanTeks(m)
            Next
        End If
    End Sub

    ' siapkan parameter tanpa membuka port
    Public Sub SiapkanUji(s As RadioSetting)
        protokol = s.Protokol
        alamatRadio = s.AlamatRadio
        alamatPc = s.AlamatPc
        digitFrek = s.DigitFrek
    End Sub

    ''' <summary>
    ''' Extracts frame bodies between FE FE and FD: FE FE E0 94 03 00 40 07 14 00 FD yields E0 94 03
    ''' 00 40 07 14 00.
    ''' </summary>
    Private Sub AmbilFrameCiv(hasil As List(Of Byte()))
        Do
            Dim akhir As Integer
            ' cari FE FE
            Dim mulai = -1
            For i = 0 To buffer.Count - 2
                If buffer(i) = &HFE AndAlso buffer(i + 1) = &HFE Then
                    mulai = i
                    Exit For
                End If
            Next
            If mulai < 0 Then
                ' tidak ada preambel; sisakan FE tunggal di akhir bila ada
                If buffer.Count > 0 AndAlso buffer(buffer.Count - 1) = &HFE Then
                    buffer.RemoveRange(0, buffer.Count - 1)
                Else
                    buffer.Clear()
                End If
                Exit Sub
            End If
            If mulai > 0 Then buffer.RemoveRange(0, mulai)
            ' lewati FE berulang
            Dim p = 0
            ' Skips repeated FE bytes so the body starts at the destination address.
            Do While p < buffer.Count AndAlso buffer(p) = &HFE
                p += 1
            Loop
            akhir = buffer.IndexOf(CByte(&HFD), p)
            If akhir < 0 Then
                ' More than 64 pending bytes without FD are discarded to resynchronize.
                If buffer.Count > 64 Then buffer.Clear()
                Exit Do
            End If
            Dim panjang = akhir - p
            ' Bodies shorter than destination, source and command are consumed but not returned.
            If panjang >= 3 Then
                hasil.Add(buffer.GetRange(p, panjang).ToArray())
            End If
            buffer.RemoveRange(0, akhir + 1)
        Loop
    End Sub

    Private Sub ProsesFrameCiv(f As Byte())
        ' f(0)=tujuan, f(1)=sumber, f(2)=cmd, isi dari f(3)
        Dim tujuan = f(0)
        Dim sumber = f(1)
        Dim cmd = f(2)
        ' A frame from the PC's own address is an echo of a sent command on the shared line.
        If sumber = alamatPc Then
            TerakhirEcho = DateTime.Now
            Exit Sub
        End If
        If sumber <> alamatRadio Then
            If sumber <> &H0 AndAlso sumber <> &HE0 Then
                AlamatLainTerlihat = sumber
            End If
            Exit Sub
        End If
        ' Accepts frames addressed to the PC or broadcast to 00.
        If tujuan <> alamatPc AndAlso tujuan <> &H0 Then Exit Sub
        TerakhirRespon = DateTime.Now
        Dim isi = f.Length - 3
        ' Commands 00 and 01 are handled the same way as replies to 03 and 04.
        Select Case cmd
            Case &H0, &H3
                ' At least four BCD bytes are required and at most five are read; the body above
                ' decodes to 14074000 Hz.
                If isi >= 4 Then
                    Dim hz = DariBcd(f, 3, Math.Min(isi, 5))
                    If hz > 0 Then RaiseEvent FrekuensiDiterima(hz)
                End If
            Case &H1, &H4
                If isi >= 1 Then RaiseEvent ModeDiterima(f(3))
        End Select
    End Sub

    ''' <summary>
    ''' Splits on semicolons, keeps only letters, digits and ?, and uppercases the rest, so
    ''' fa00014074000; becomes FA00014074000. Empty results are skipped.
    ''' </summary>
    Private Sub AmbilPesanTeks(hasil As List(Of String))
        Do
            Dim akhir = buffer.IndexOf(CByte(AscW(";"c)))
            If akhir < 0 Then
                ' Stops an endless run without a semicolon from growing the buffer past 256 bytes.
                If buffer.Count > 256 Then buffer.Clear()
                Exit Do
            End If
            Dim teks = System.Text.Encoding.ASCII.GetString(buffer.GetRange(0, akhir).ToArray())
            buffer.RemoveRange(0, akhir + 1)
            Dim bersih = New String(teks.Where(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "?"c).ToArray())
            teks = bersih.ToUpperInvariant()
            If teks <> "" Then hasil.Add(teks)
        Loop
    End Sub

    Private Sub ProsesPesanTeks(m As String)
        ' A reply ending in ? marks a command the radio refused.
        If m.EndsWith("?") Then
            TerakhirDitolak = DateTime.Now
            Exit Sub
        End If
        If m.StartsWith("FA") AndAlso m.Length > 2 Then
            Dim s = m.Substring(2)
            If s.All(Function(ch) Char.IsDigit(ch)) Then
                Dim hz As Long
                If Long.TryParse(s, hz) AndAlso hz > 0 Then
                    ' Adopts the reply's width, so later SetFrekuensi pads to match: FA00014074000
                    ' sets the width to 11 and reports 14074000 Hz.
                    digitFrek = s.Length
                    TerakhirRespon = DateTime.Now
                    RaiseEvent FrekuensiDiterima(hz)
                End If
            End If
        ElseIf m.StartsWith("MD") AndAlso m.Length >= 3 Then
            Dim kode As Integer
            ' Yaesu replies carry the mode in the last character, after MD0, so MD02 gives 1.
            ' Other protocols read the third character, so MD2 also gives 1.
            If protokol = ProtokolRadio.YaesuCat Then
                kode = KodeDariYaesu(m(m.Length - 1))
            Else
                kode = KodeDariKenwood(m(2))
            End If
            If kode >= 0 Then
                TerakhirRespon = DateTime.Now
                RaiseEvent ModeDiterima(CByte(kode))
            End If
        End If
    End Sub
End Class
