Imports System.IO
Imports System.Net.Http

''' <summary>Database Callbook lokal (CSV) &amp; impor file callbook baru.</summary>
Partial Module CallbookCsvIO


    ''' <summary>Unduh CSV callbook dari server lalu impor.</summary>
    ''' <returns>Jumlah entri callsign yang berhasil diimpor.</returns>
    Public Async Function UnduhImporCallbook() As Task(Of Integer)
        Try
            ' Adds TLS 1.2 and 1.1 to the enabled protocols, keeping existing ones; if setting
            ' this fails, the download still proceeds.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or
                System.Net.SecurityProtocolType.Tls12 Or
                System.Net.SecurityProtocolType.Tls11
        Catch
        End Try

        Using client As New Net.Http.HttpClient()
            ' Allows 90 seconds; the whole CSV is read into memory before import, and errors
            ' propagate to the caller.
            client.Timeout = TimeSpan.FromSeconds(90)
            Dim teks As String = Await client.GetStringAsync(URL_UPDATE_CALLBOOK)
            Return ImporDariTeksCsv(teks)
        End Using
    End Function

End Module
