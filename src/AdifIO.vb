Imports System.IO
Imports System.Text

''' <summary>
''' Modul untuk ekspor dan impor database QSO dalam format ADIF (Amateur Data Interchange Format).
''' File ADIF adalah standar industri untuk pertukaran data logger radio amatir.
''' Lihat: https://www.adif.org/
''' </summary>
Module AdifIO

    ''' <summary>
    ''' Mengekspor seluruh data QSO ke file ADIF.
    ''' </summary>
    ''' <param name="dt">DataTable berisi data QSO</param>
    ''' <param name="path">Path file output</param>
    ''' <returns>Jumlah record yang berhasil diekspor</returns>
    Public Function EksporKeAdif(dt As DataTable, path As String) As Integer
        Dim sb As New StringBuilder()
        ' --- Header ADIF ---
        sb.AppendLine("Diekspor dari Simple QSO Logger")
        sb.AppendLine("<ADIF_VER:5>3.1.4")
        sb.AppendLine("<PROGRAMID:15>SimpleQSOLogger")
        sb.AppendLine("<EOH>")
        sb.AppendLine()

        Dim jumlah As Integer = 0
        For Each row As DataRow In dt.Rows

            Dim qso As New StringBuilder()
            TulisFieldAdif(qso, "CALL", AmanString(row, "Callsign"))
            TulisFieldAdif(qso, "BAND", AmanString(row, "Band"))
            TulisFieldAdif(qso, "FREQ", AmanString(row, "Freq"))
            TulisFieldAdif(qso, "MODE", AmanString(row, "Mode"))
            ' ADIF menggunakan format YYYYMMDD
            TulisFieldAdif(qso, "QSO_DATE", AmanString(row, "TanggalUTC").Replace("-", ""))
            ' ADIF menggunakan format HHMMSS
            TulisFieldAdif(qso, "TIME_ON", AmanString(row, "WaktuUTC").Replace(":", ""))
            TulisFieldAdif(qso, "RST_SENT", AmanString(row, "RSTSent"))
            TulisFieldAdif(qso, "RST_RCVD", AmanString(row, "RSTRcvd"))
            TulisFieldAdif(qso, "NAME", AmanString(row, "Nama"))
            TulisFieldAdif(qso, "QTH", AmanString(row, "Provinsi"))
            TulisFieldAdif(qso, "COMMENT", AmanString(row, "Catatan"))
            qso.Append("<EOR>")
            sb.AppendLine(qso.ToString())
            jumlah += 1
        Next

        File.WriteAllText(path, sb.ToString(), Encoding.UTF8)
        Return jumlah
    End Function

    Private Function AmanString(row As DataRow, kolom As String) As String
        If row.Table.Columns.Contains(kolom) AndAlso Not IsDBNull(row(kolom)) Then
            Return Convert.ToString(row(kolom))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Menulis satu field ADIF. Format: &lt;NAMA:panjang&gt;nilai
    ''' </summary>
    Private Sub TulisFieldAdif(sb As StringBuilder, nama As String, nilai As String)
        If String.IsNullOrEmpty(nilai) Then Return
        sb.Append("<").Append(nama).Append(":").Append(nilai.Length).Append(">").Append(nilai).Append(" ")
    End Sub

    ''' <summary>
    ''' Mengimpor data QSO dari file ADIF.
    ''' Mendukung field-field ADIF standar untuk QSO.
    ''' </summary>
    Public Function ImporDariAdif(path As String) As Integer
        Dim teks As String = File.ReadAllText(path)
        Dim records = ParseAdifText(teks)
        Dim jumlah As Integer = 0

        For Each rec In records
            Dim callsign = AmbilNilai(rec, "CALL")
            If String.IsNullOrWhiteSpace(callsign) Then Continue For

            ' Konversi tanggal ADIF (YYYYMMDD) ke format database (YYYY-MM-DD)
            Dim tgl = AmbilNilai(rec, "QSO_DATE")
            Dim tanggalFmt As String = ""
            If tgl.Length = 8 Then
                tanggalFmt = tgl.Substring(0, 4) & "-" & tgl.Substring(4, 2) & "-" & tgl.Substring(6, 2)
            End If

            ' Konversi waktu ADIF (HHMMSS) ke format database (HH:MM:SS)
            Dim waktu = AmbilNilai(rec, "TIME_ON")
            Dim waktuFmt As String = ""
            If waktu.Length >= 4 Then
                Dim jam As String = waktu.Substring(0, 2)
                Dim mnt As String = waktu.Substring(2, 2)
                Dim dtk As String = If(waktu.Length >= 6, waktu.Substring(4, 2), "00")
                waktuFmt = jam & ":" & mnt & ":" & dtk
            End If

            Database.TambahQSO(
                callsign.ToUpper(),
                AmbilNilai(rec, "BAND").ToUpper(),
                AmbilNilai(rec, "FREQ"),
                AmbilNilai(rec, "MODE"),
                tanggalFmt,
                waktuFmt,
                AmbilNilai(rec, "RST_SENT"),
                AmbilNilai(rec, "RST_RCVD"),
                AmbilNilai(rec, "NAME"),
                AmbilNilai(rec, "QTH"),
                AmbilNilai(rec, "COMMENT")
            )
            jumlah += 1
        Next

        Return jumlah
    End Function

    ''' <summary>
    ''' Mem-parse teks ADIF menjadi daftar dictionary field-value.
    ''' Mengabaikan header dan hanya memproses record setelah EOH.
    ''' </summary>
    Private Function ParseAdifText(teks As String) As List(Of Dictionary(Of String, String))
        Dim hasil As New List(Of Dictionary(Of String, String))()

        ' Pisahkan header dan body
        Dim idxEOH As Integer = teks.IndexOf("<EOH>", StringComparison.OrdinalIgnoreCase)
        Dim body As String = teks
        If idxEOH >= 0 Then
            body = teks.Substring(idxEOH + 5)
        End If

        ' Pisahkan record-record berdasarkan <EOR>
        Dim records = System.Text.RegularExpressions.Regex.Split(body, "<eor>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        Dim regexField As New System.Text.RegularExpressions.Regex("<([A-Za-z0-9_]+):(\d+)(:[A-Za-z]+)?>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        For Each rec As String In records
            If String.IsNullOrWhiteSpace(rec) Then Continue For

            Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim match As System.Text.RegularExpressions.Match = regexField.Match(rec)

            While match.Success
                Dim nama As String = match.Groups(1).Value.ToUpper()
                Dim panjang As Integer = Integer.Parse(match.Groups(2).Value)
                Dim startVal As Integer = match.Index + match.Length
                Dim lanjut As Integer = Math.Min(startVal + panjang, rec.Length)
                If startVal + panjang <= rec.Length Then
                    ' Panjang dari ekspor Form1 (FieldAdif) dihitung dalam byte UTF-8, bukan karakter.
                    Dim nilai As String = rec.Substring(startVal, panjang)
                    Do While Encoding.UTF8.GetByteCount(nilai) > panjang
                        nilai = nilai.Remove(nilai.Length - 1)
                    Loop
                    dict(nama) = nilai
                    lanjut = startVal + nilai.Length
                End If
                match = regexField.Match(rec, lanjut)
            End While

            If dict.Count > 0 Then hasil.Add(dict)
        Next

        Return hasil
    End Function

    Private Function AmbilNilai(dict As Dictionary(Of String, String), key As String) As String
        If dict.ContainsKey(key) Then
            Return dict(key)
        End If
        Return ""
    End Function

End Module
