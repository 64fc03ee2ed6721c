''' <summary>
''' Exercises the callbook form (Form2): adding entries, uppercasing them, overwriting one by
''' clicking its row, searching, counting and deleting. It also covers CSV import through the file
''' dialog, and rejection of a CSV that has no Callsign column. The two private helpers read the
''' grid's Callsign column and fill in and save an entry, so assertions compare the grid as it is
''' displayed. Every test calls Siapkan first, and the first test also clears the callbook so that
''' counts start at zero.
''' </summary>
Public Class CallbookTests

    ''' <summary>
    ''' Reads the Callsign cell of every grid row in display order, so assertions see the grid as
    ''' shown, including any active search filter.
    ''' </summary>
    Private Shared Function Callsigns(f As Form2) As List(Of String)
        Return Ambil(Of DataGridView)(f, "dgvCallbook").Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Callsign").Value)).ToList()
    End Function

    ''' <summary>
    ''' Fills callsign, name and a fixed province, saves, then returns the grid's callsigns so the
    ''' caller can assert on the resulting list directly.
    ''' </summary>
    Private Shared Function Tambah(f As Form2, callsign As String, nama As String) As List(Of String)
        Isi(f, "txtCallsign", callsign) : Isi(f, "txtNama", nama) : Isi(f, "txtProvinsi", "Jawa Barat")
        Klik(f, "btnSimpan")
        Return Callsigns(f)
    End Function

    <Fact>
    Public Sub Callbook_TambahEditHapusCariDanJumlah()
        Siapkan()
        Using f As New Form2()
            f.Show()
            ' Clears the callbook first, confirming with Yes, so the count and row order do not
            ' depend on earlier tests.
            DenganDialog(Sub() Klik(f, "btnHapusSemua"), Tekan("Yes"))
            Assert.Equal("Total entry Callbook: 0", Ambil(Of Label)(f, "lblJumlah").Text)
            ' Saving with an empty callsign must raise a validation message; pesan(0) is the text
            ' of the first dialog shown.
            Dim pesan = DenganDialog(Sub() Klik(f, "btnSimpan"), Tekan("OK"))
            Assert.Equal("Validasi: Callsign wajib diisi.", pesan(0))

            ' Entered in lowercase on purpose: the next assertion expects it back as YB0AAA.
            Tambah(f, "yb0aaa", "Budi")
            Assert.Equal({"YB0AAA", "YB0BBB"}, Tambah(f, "YB0BBB", "Siti"))
            ' After a successful save the callsign box is emptied for the next entry.
            Assert.Equal("", Ambil(Of TextBox)(f, "txtCallsign").Text)

            ' Klik baris mengisi kotak; Simpan menimpa entri itu.
            Panggil(f, "dgvCallbook_CellClick", Nothing, New DataGridViewCellEventArgs(0, 1))
            Assert.Equal("Siti", Ambil(Of TextBox)(f, "txtNama").Text)
            Isi(f, "txtNama", "Siti Aminah")
            Klik(f, "btnSimpan")
            ' Checked in the database rather than the grid; with the count of 2 below, this shows
            ' the save replaced the existing record instead of adding another.
            Assert.Equal("Siti Aminah", Database.CariCallbook("YB0BBB")("Nama"))

            ' "aminah" finds "Siti Aminah", so the search matches names regardless of case; the
            ' count label stays at 2, so it counts the whole callbook, not the filtered rows.
            Isi(f, "txtCari", "aminah")
            Assert.Equal({"YB0BBB"}, Callsigns(f))
            Assert.Equal("Total entry Callbook: 2", Ambil(Of Label)(f, "lblJumlah").Text)
            ' Clearing the search brings all rows back before the delete step.
            Isi(f, "txtCari", "")

            ' Deletion targets the callsign typed into the box, not a selected row.
            Isi(f, "txtCallsign", "YB0AAA")
            DenganDialog(Sub() Klik(f, "btnHapus"), Tekan("Yes"))
            Assert.Equal({"YB0BBB"}, Callsigns(f))
            DenganDialog(Sub() Klik(f, "btnHapusSemua"), Tekan("Yes"))
            Assert.Empty(Callsigns(f))
        End Using
    End Sub

    <Fact>
    Public Sub ImporCsv_LewatDialogFile_KutipDanKomaDalamKolom()
        Siapkan()
        Dim csv = Path.Combine(FolderUji, "callbook.csv")
        ' One data row has a quoted name containing a comma and a quoted note with doubled quotes;
        ' the Bali row without a callsign and the blank line must be skipped, leaving 2 imports.
        File.WriteAllText(csv, "Provinsi,Callsign,Nama,Catatan" & vbCrLf &
                          "Jawa Barat,yb1csv,""Budi, Jr."",""kata """"oke""""""" & vbCrLf &
                          "Bali,,Tanpa Callsign," & vbCrLf & vbCrLf &
                          "Bali,YB9CSV,Made,")
        Using f As New Form2()
            f.Show()
            ' The file picker is the first dialog and the result message the second, so the result
            ' text is pesan(1).
            Dim pesan = DenganDialog(Sub() Klik(f, "btnImportCsv"), PilihFile(csv), Tekan("OK"))
            Assert.Equal("Import Berhasil: 2 entry berhasil diimpor ke Callbook.", pesan(1))
            Assert.Contains("YB1CSV", Callsigns(f))
        End Using
        Dim r = Database.CariCallbook("YB1CSV")
        Assert.Equal("Budi, Jr.", r("Nama"))
        ' Doubled quotes inside a quoted field collapse to a single quote character.
        Assert.Equal("kata ""oke""", r("Catatan"))
        Assert.Equal("Made", Database.CariCallbook("YB9CSV")("Nama"))
    End Sub

    <Fact>
    Public Sub ImporCsv_TanpaKolomCallsign_Ditolak()
        Siapkan()
        Dim csv = Path.Combine(FolderUji, "salah.csv")
        File.WriteAllText(csv, "Nama,Provinsi" & vbLf & "Budi,Bali" & vbLf)
        ' Called directly, without the form, so the thrown exception and its message can be
        ' asserted on.
        Dim ex = Assert.Throws(Of Exception)(Function() CallbookCsvIO.ImporCallbookCsv(csv))
        Assert.StartsWith("Kolom 'Callsign' tidak ditemukan", ex.Message)
    End Sub
End Class
