' Exchanges frames with a radio over a serial port, each made of FE FE, destination address,
' source address, command, optional data and FD. Buka calls Tutup first, opens the port and starts
' a background thread that writes the frames Kirim puts on a queue, spacing writes away from
' recently received bytes. Tutup completes that queue, waits briefly for the thread and then
' closes the port. Received bytes, from DataReceived or BacaManual, are appended to a shared
' buffer and cut into frames by AmbilFrame. ProsesFrame then filters them by address and raises
' the frequency, mode and rejection events while updating timestamps and counters.
Imports System.IO.Ports
Imports System.Threading
Imports System.Collections.Concurrent

Public Class IcomCiv
    Private port As SerialPort
    ''' <summary>
    ''' Received bytes not yet cut into frames, including a partial frame waiting for its FD; only
    ''' touched while holding kunci.
    ''' </summary>
    Private ReadOnly buffer As New List(Of Byte)
    Private ReadOnly kunci As New Object()
    ''' <summary>
    ''' Held around a whole read, so the DataReceived thread and BacaManual never read the port or
    ''' fill the buffer at the same time.
    ''' </summary>
    Private ReadOnly kunciBaca As New Object()
    Private alamatRadio As Byte, alamatPc As Byte
    Private antrian As BlockingCollection(Of Byte())
    Private threadKirim As Thread
    Public Event FrekuensiDiterima(ByVal hz As Long)
    Public Event ModeDiterima(ByVal kode As Byte)
    Public Event PerintahDitolak()
    ''' <summary>
    ''' These start as Nothing, which is Date.MinValue, so any elapsed-time check against them
    ''' yields a huge value until they are first set.
    ''' </summary>
    Public Property TerakhirRespon As Date = Nothing
    Public Property TerakhirByte As Date = Nothing
    Public Property TerakhirEcho As Date = Nothing
    Public Property TerakhirTransceive As Date = Nothing
    Public Property TerakhirSet As Date = Nothing
    Public Property AlamatLainTerlihat As Byte = 0
    Public Property JumlahByte As Long = 0
    Public Property JumlahByteKirim As Long = 0
    Public Property JumlahTabrakan As Long = 0
    Public Property ErrorTerakhir As String = ""
    Public ReadOnly Property Terbuka As Boolean
        Get
            Return port IsNot Nothing AndAlso port.IsOpen
        End Get
    End Property

    Public Sub Buka(ByVal s As RadioSetting)
        Tutup()
        Me.alamatRadio = s.AlamatRadio
        Me.alamatPc = s.AlamatPc

        Dim p As New SerialPort(s.PortName, s.BaudRate, Parity.None, 8, StopBits.One)
        p.Handshake = Handshake.None
        p.DtrEnable = s.Dtr
        p.RtsEnable = s.Rts
        p.ReadTimeout = 500
        p.WriteTimeout = 500

        p.ReceivedBytesThreshold = 1
        AddHandler p.DataReceived, AddressOf Port_DataReceived



        ' If Open fails, the handler is detached and the port disposed before rethrowing; port
        ' stays Nothing because Tutup already cleared it.
        Try
            p.Open()
        Catch
            RemoveHandler p.DataReceived, AddressOf Port_DataReceived
            p.Dispose()
            Throw
        End Try

        SyncLock kunci : buffer.Clear() : End SyncLock

        ' reset statistik untuk instance BARU
        TerakhirRespon = Nothing
        TerakhirByte = Nothing
        TerakhirEcho = Nothing
        TerakhirTransceive = Nothing
        TerakhirSet = Nothing
        AlamatLainTerlihat = 0
        JumlahByte = 0
        JumlahByteKirim = 0
        JumlahTabrakan = 0
        ErrorTerakhir = ""

        Try
            p.DiscardInBuffer()
        Catch
        End Try

        ' The port is published only after it is open and the counters are reset, so the reader
        ' and sender never see a half-prepared port.
        Me.port = p


        ' antrian + thread kirim
        Dim q As New BlockingCollection(Of Byte())
        Me.antrian = q
        ' The thread captures the local queue q rather than the field, so after Tutup clears
        ' antrian it still drains only its own queue and ends when that queue is completed.
        Me.threadKirim = New Thread(Sub() LoopKirim(q))
        threadKirim.IsBackground = True
        threadKirim.Name = "CI-V kirim"
        threadKirim.Start()
    End Sub

    Public Sub Tutup()
        Dim pLokal As SerialPort
        Dim qLokal = antrian
        antrian = Nothing
        If qLokal IsNot Nothing Then
            ' CompleteAdding ends GetConsumingEnumerable once queued frames are taken; the join
            ' then gives pending writes up to 700 ms before the port is closed.
            Try : qLokal.CompleteAdding() : Catch : End Try
        End If
        Dim tLokal = threadKirim
        threadKirim = Nothing
        If tLokal IsNot Nothing Then
            Try : tLokal.Join(700) : Catch : End Try
        End If
        If port Is Nothing Then Exit Sub
        pLokal = port
        port = Nothing
        Try
            RemoveHandler pLokal.DataReceived, AddressOf Port_DataReceived
            If pLokal.IsOpen Then pLokal.Close()
        Catch
        End Try
        Try
            pLokal.Dispose()
        Catch
        End Try
    End Sub

    Public ReadOnly Property TransceiveAktif As Boolean
        Get
            ' True for 1.5 s after the last broadcast; while TerakhirTransceive is still MinValue
            ' the difference is huge, so it is false.
            Return (Date.Now - TerakhirTransceive).TotalMilliseconds < 1500
        End Get
    End Property

    Public Sub MintaFrekuensi()
        ' While the radio is broadcasting its own changes, polling is skipped because the
        ' broadcasts already carry the value.
        If TransceiveAktif Then Exit Sub
        Kirim(&H3, Nothing)
    End Sub

    Public Sub MintaMode()
        If TransceiveAktif Then Exit Sub
        Kirim(&H4, Nothing)
    End Sub

    Public Sub SetFrekuensi(ByVal hz As Long)
        TerakhirSet = Date.Now
        Kirim(&H5, KeBcd(hz))
    End Sub

    Public Sub SetMode(ByVal kode As Byte)
        TerakhirSet = Date.Now
        Kirim(&H6, New Byte() {kode})
    End Sub


    Private Sub Kirim(ByVal cmd As Byte, ByVal data As Byte())
        Dim q = antrian
        If q Is Nothing OrElse q.IsAddingCompleted Then Exit Sub
        ' With more than 8 frames waiting, poll requests (03, 04) are dropped but set commands are
        ' still queued.
        If q.Count > 8 Then
            If cmd = &H3 Then Exit Sub
            If cmd = &H4 Then Exit Sub
        End If
        Dim f As New List(Of Byte)
        f.Add(&HFE) : f.Add(&HFE) : f.Add(alamatRadio) : f.Add(alamatPc) : f.Add(cmd)
        If data IsNot Nothing Then f.AddRange(data)
        f.Add(&HFD)
        ' Tutup can complete the queue between the check above and this add; the resulting
        ' exception is swallowed and the frame is lost.
        Try : q.TryAdd(f.ToArray()) : Catch : End Try
    End Sub


    Private Sub LoopKirim(ByVal q As BlockingCollection(Of Byte()))
        Try
            For Each f As Byte() In q.GetConsumingEnumerable()


                Dim awal = Date.Now
                ' Waits until 40 ms have passed since the last received byte, but never longer
                ' than 300 ms in total, so writes avoid talking over incoming traffic.
                While (Date.Now - TerakhirByte).TotalMilliseconds < 40 AndAlso (Date.Now - awal).TotalMilliseconds < 300
                    Thread.Sleep(15)
                End While

                Dim p = port
                ' Frames taken while the port is closed are discarded, not requeued.
                If p Is Nothing OrElse Not p.IsOpen Then Continue For
                Try
                    p.Write(f, 0, f.Length)
                    JumlahByteKirim += f.Length
                    ErrorTerakhir = ""                       ' ← kirim sukses: bersihkan error
                Catch ex As Exception
                    ErrorTerakhir = ex.Message               ' ← kirim gagal
                End Try
                ' Keeps at least 40 ms between consecutive frames.
                Thread.Sleep(40)
            Next
        Catch
        End Try
    End Sub

    Public Shared Function KeBcd(ByVal hz As Long) As Byte()
        ' Converts to five packed-BCD bytes, lowest digit pair first; e.g. 14,074,000 gives 00 40
        ' 07 14 00. Only the lowest ten decimal digits are kept.
        Dim d(4) As Byte, sisa As Long = hz, p As Integer, i As Integer = 0
        Do While i <= 4
            p = CInt(sisa Mod 100)
            sisa = sisa \ 100
            d(i) = CByte(((p \ 10) << 4) Or (p Mod 10))
            i += 1
        Loop
        Return d
    End Function


    Public Shared Function DariBcd(ByVal data As Byte(), ByVal mulai As Integer, ByVal jumlah As Integer) As Long
        Dim hasil As Long = 0
        ' Walks from the last byte back to the first, undoing KeBcd: 00 40 07 14 00 gives
        ' 14,074,000. Any nibble above 9 returns -1.
        For i As Integer = (mulai + jumlah - 1) To mulai Step -1
            Dim tinggi As Integer = (data(i) >> 4) And &HF
            Dim rendah As Integer = data(i) And &HF
            If tinggi > 9 OrElse rendah > 9 Then Return -1
            hasil = (hasil * 100) + (tinggi * 10) + rendah
        Next
        Return hasil
    End Function

    ''' <summary>
    ''' ProsesFrame treats "?" as an unknown mode and drops that frame.
    ''' </summary>
    Public Shared Function NamaMode(ByVal kode As Byte) As String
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

    Private Sub Port_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        ' DataReceived runs on a thread other than the UI thread, so the events raised from here
        ' reach listeners on that thread.
        BacaTersedia(TryCast(sender, SerialPort))
    End Sub

    Public Sub BacaManual()
        BacaTersedia(port)
    End Sub

    Private Sub BacaTersedia(ByVal p As SerialPort)
        If p Is Nothing Then Exit Sub
        ' Frames are gathered while the locks are held and processed after both are released, so
        ' event handlers never run while a lock is held.
        Dim frameSelesai As New List(Of Byte())


        Dim jumlah As Integer
        Dim data As Byte()
        SyncLock kunciBaca
            Try
                If Not p.IsOpen Then Exit Sub
                Dim terbaca = p.BytesToRead
                If terbaca <= 0 Then Exit Sub
                data = New Byte(terbaca - 1) {}
                jumlah = p.Read(data, 0, terbaca)
                If jumlah > 0 Then
                    TerakhirByte = Date.Now
                    JumlahByte += jumlah
                End If
                SyncLock kunci
                    For i As Integer = 0 To jumlah - 1
                        buffer.Add(data(i))
                    Next
                    AmbilFrame(frameSelesai)
                End SyncLock
            Catch
                ' A read error drops this batch, and frames already cut from it are not processed.
                Exit Sub
            End Try
        End SyncLock
        For Each f As Byte() In frameSelesai
            Try
                ProsesFrame(f)
            Catch
            End Try
        Next
    End Sub

    Private Sub AmbilFrame(ByVal hasil As List(Of Byte()))
        Do
            Dim awal As Integer = -1
            For i As Integer = 0 To buffer.Count - 2
                If buffer(i) = &HFE AndAlso buffer(i + 1) = &HFE Then
                    awal = i : Exit For
                End If
            Next
            If awal < 0 Then
                ' With no FE FE pair, a trailing FE is kept because the next read may complete the
                ' preamble; e.g. buffer 12 FE becomes FE, while 12 34 is cleared.
                If buffer.Count > 0 AndAlso buffer(buffer.Count - 1) = &HFE Then
                    buffer.RemoveRange(0, buffer.Count - 1)
                    Exit Sub
                Else
                    buffer.Clear() : Exit Sub
                End If
            End If
            If awal > 0 Then buffer.RemoveRange(0, awal)
            Dim mulaiData As Integer = 0
            ' Skips every FE of the preamble, so frames with more than two leading FE bytes still
            ' parse.
            While mulaiData < buffer.Count AndAlso buffer(mulaiData) = &HFE
                mulaiData += 1
            End While
            Dim akhir As Integer = buffer.IndexOf(CByte(&HFD), mulaiData)
            If akhir < 0 Then
                ' With no FD yet, the partial frame waits for more bytes unless the buffer has
                ' grown past 64 bytes.
                If buffer.Count > 64 Then buffer.Clear()
                Exit Do
            End If
            Dim panjang As Integer = akhir - mulaiData
            ' Stores the frame without preamble and FD; e.g. FE FE 22 11 04 05 FD yields 22 11 04
            ' 05. Bodies under 3 bytes are dropped, but their bytes are still removed.
            If panjang >= 3 Then hasil.Add(buffer.GetRange(mulaiData, panjang).ToArray())
            buffer.RemoveRange(0, akhir + 1)
        Loop
    End Sub

    Private Sub ProsesFrame(ByVal f As Byte())
        Dim tujuan As Byte = f(0)
        Dim asal As Byte = f(1)
        Dim cmd As Byte = f(2)

        '-- klasifikasi alamat ----
        If asal = alamatPc Then TerakhirEcho = Date.Now : Exit Sub ' echo kita sendiri
        ' Frames from another source are not used; 00 and E0 are ignored, FC (the jam frame sent
        ' on a collision) is counted, and any other source is recorded in AlamatLainTerlihat.
        If asal <> alamatRadio Then
            Select Case asal
                Case &H0, &HE0
                Case &HFC : JumlahTabrakan += 1
                Case Else : AlamatLainTerlihat = asal
            End Select
            Exit Sub
        End If
        ' Only frames addressed to this PC or to broadcast address 00 are used.
        If tujuan <> alamatPc AndAlso tujuan <> &H0 Then Exit Sub

        ' FC = tabrakan (dua radio bicara bersamaan)
        If Array.IndexOf(f, CByte(&HFC)) >= 0 Then
            JumlahTabrakan += 1
            Exit Sub
        End If

        TerakhirRespon = Date.Now


        ' TerakhirTransceive hanya ditandai pada siaran transceive (tujuan 00, cmd 00/01)
        If tujuan = &H0 Then
            If cmd = &H0 OrElse cmd = &H1 Then TerakhirTransceive = TerakhirRespon
        End If


        ' Number of data bytes after destination, source and command.
        Dim datalen As Integer = f.Length - 3
        Select Case cmd
            Case &H0, &H3
                ' Frequency frames need exactly 5 BCD bytes, and results outside 30 kHz to 60 MHz
                ' are ignored; that range also excludes the -1 DariBcd returns for bad digits.
                If datalen = 5 Then
                    Dim hz As Long = DariBcd(f, 3, 5)
                    If hz >= 30000 AndAlso hz <= 60000000L Then
                        RaiseEvent FrekuensiDiterima(hz)
                    End If
                End If
            Case &H1, &H4
                ' Only the first data byte is checked and reported; any bytes after it are
                ' ignored.
                If datalen >= 1 AndAlso NamaMode(f(3)) <> "?" Then
                    RaiseEvent ModeDiterima(f(3))
                End If
            Case &HFA
                ' An FA reply is reported only within 1.5 s of the last set command, so FA replies
                ' to polls are ignored.
                If (Date.Now - TerakhirSet).TotalMilliseconds < 1500 Then
                    RaiseEvent PerintahDitolak()
                End If
        End Select
    End Sub
End Class
