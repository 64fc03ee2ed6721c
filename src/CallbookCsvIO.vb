Imports System.IO
Imports System.Net.Http
Imports System.Text

Partial Module CallbookCsvIO

    Private Const URL_UPDATE_CALLBOOK As String = "https://callbook.example/db/callbook.csv"

    ''' <summary>
    ''' Memperbarui Callbook dengan mengunduh CSV dari server.
    ''' Mengembalikan jumlah data yang berhasil diimpor.
    ''' </summary>
    Public Async Function UpdateCallbookDariServerAsync() As Task(Of Integer)
        ' Menggunakan HttpClient dengan protocol TLS 1.2 sudah diatur oleh CallsignLookup
        Using client As New HttpClient()

            ' Tambahkan spoofing agar terhindar dari blokir hosting Hostinger (403 Forbidden)
            client.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (SimpleQSOLogger Desktop App)")

            Dim response As HttpResponseMessage = Await client.GetAsync(If(Configuration.ConfigurationManager.AppSettings("URL_UPDATE_CALLBOOK"), URL_UPDATE_CALLBOOK) & "?v=" & DateTime.Now.Ticks)
            response.EnsureSuccessStatusCode()

            Dim teksCsv As String = Await response.Content.ReadAsStringAsync()

            ' Langsung proses teks CSV-nya tanpa menyimpan ke file lokal
            Return ImporDariTeksCsv(teksCsv)

        End Using
    End Function

    ''' <summary>
    ''' Mengimpor data Callbook dari file CSV lokal.
    ''' File CSV harus memiliki header: Callsign,Nama,Provinsi,Catatan
    ''' </summary>
    Public Function ImporCallbookCsv(path As String) As Integer
        Dim teks As String = File.ReadAllText(path, Encoding.UTF8)
        Return ImporDariTeksCsv(teks)
    End Function

    ''' <summary>
    ''' Logika inti parsing teks CSV dan penyimpanan ke database.
    ''' Bisa menerima input teks dari internet ataupun teks dari file lokal.
    ''' </summary>
    Private Function ImporDariTeksCsv(teks As String) As Integer
        Dim daftarBaris = ParseCsv(teks)
        If daftarBaris.Count = 0 Then Return 0

        ' Baris pertama adalah header
        Dim headerBaris = daftarBaris(0)

        ' Cari indeks kolom
        Dim idxCallsign As Integer = CariIndexKolom(headerBaris, "callsign")
        Dim idxNama As Integer = CariIndexKolom(headerBaris, "nama")
        Dim idxProvinsi As Integer = CariIndexKolom(headerBaris, "provinsi")
        Dim idxCatatan As Integer = CariIndexKolom(headerBaris, "catatan")

        If idxCallsign = -1 Then
            Throw New Exception("Kolom 'Callsign' tidak ditemukan di baris pertama CSV. Pastikan baris pertama berisi nama kolom, contoh: Callsign,Nama,Provinsi,Catatan")
        End If

        ' Mulai dari baris kedua (indeks 1)
        Dim dataList As New List(Of Dictionary(Of String, String))
        For i As Integer = 1 To daftarBaris.Count - 1
            Dim baris = daftarBaris(i)
            If idxCallsign >= baris.Count Then Continue For

            Dim callsign As String = baris(idxCallsign).Trim()
            If String.IsNullOrEmpty(callsign) Then Continue For

            Dim row As New Dictionary(Of String, String)
            row("Callsign") = callsign
            row("Nama") = AmbilKolom(baris, idxNama)
            row("Provinsi") = AmbilKolom(baris, idxProvinsi)
            row("Catatan") = AmbilKolom(baris, idxCatatan)
            dataList.Add(row)
        Next

        Database.SimpanCallbookBanyak(dataList)
        Return dataList.Count
    End Function

    ''' <summary>
    ''' Mengambil nilai kolom berdasarkan indeks, mengembalikan string kosong jika indeks tidak valid.
    ''' </summary>
    Private Function AmbilKolom(kolom As List(Of String), idx As Integer) As String
        If idx >= 0 AndAlso idx < kolom.Count Then
            Return kolom(idx).Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Mencari indeks kolom berdasarkan nama (tidak peka huruf besar/kecil).
    ''' </summary>
    Private Function CariIndexKolom(header As List(Of String), namaKolom As String) As Integer
        For i As Integer = 0 To header.Count - 1
            If header(i).Trim().ToLower() = namaKolom.ToLower() Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Mem-parse teks CSV sederhana tanpa library eksternal.
    ''' Mendukung pemisah koma dan menghormati kutip ganda untuk field yang mengandung koma.
    ''' </summary>
    Private Function ParseCsv(teks As String) As List(Of List(Of String))
        Dim hasil As New List(Of List(Of String))()
        Dim baris As New List(Of String)()
        Dim sel As New StringBuilder()
        Dim dalamKutip As Boolean = False

        For i As Integer = 0 To teks.Length - 1
            Dim c As Char = teks(i)
            If dalamKutip Then
                If c = """"c Then
                    ' Dua tanda kutip berturut-turut = kutip literal
                    If i + 1 < teks.Length AndAlso teks(i + 1) = """"c Then
                        sel.Append(""""c)
                        i += 1
                    Else
                        dalamKutip = False
                    End If
                Else
                    sel.Append(c)
                End If
            Else
                Select Case c
                    Case """"c
                        dalamKutip = True
                    Case ","c
                        baris.Add(sel.ToString())
                        sel.Clear()
                    Case ControlChars.Cr
                        Continue For ' Abaikan CR
                    Case ControlChars.Lf
                        baris.Add(sel.ToString())
                        sel.Clear()
                        If baris.Count > 1 OrElse baris(0).Trim() <> "" Then
                            hasil.Add(baris)
                        End If
                        baris = New List(Of String)()
                    Case Else
                        sel.Append(c)
                End Select
            End If
        Next

        ' Baris terakhir tanpa newline
        If sel.Length > 0 OrElse baris.Count > 0 Then
            baris.Add(sel.ToString())
            hasil.Add(baris)
        End If

        Return hasil
    End Function

End Module
