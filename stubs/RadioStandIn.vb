Imports System.Text

''' <summary>
''' Stand-in radio (not a real transceiver): one radio on a serial line, read from input and
''' answered on output. Icom CI-V at its own address answering the PC (E0): 03 read frequency,
''' 04 read mode, 05 set frequency and 06 set mode (acknowledged FB; anything else FA). Yaesu CAT
''' (8-digit FA, MD0x) and Kenwood (11-digit FA, MDx): text commands ending in ";", "?;" for an
''' unknown one. It keeps its frequency and mode, so what is set is what it later reports.
''' </summary>
Public Class RadioStandIn
    Private ReadOnly protokol As String
    Private ReadOnly alamat As Byte
    Private Const ALAMAT_PC As Byte = &HE0
    Public Property FrekuensiHz As Long = 14074000
    Public Property ModeCiv As Byte = 1         ' USB
    Public Property ModeTeks As Char = "2"c     ' USB pada Yaesu dan Kenwood
    Private ReadOnly masuk As New List(Of Byte)
    Private keluar As Stream

    Public Sub New(protokol As String, alamat As Byte)
        Me.protokol = protokol.ToLowerInvariant()
        Me.alamat = alamat
    End Sub

    Public Sub Jalankan(input As Stream, output As Stream)
        keluar = output
        Dim buf(255) As Byte
        Do
            Dim n = input.Read(buf, 0, buf.Length)
            If n <= 0 Then Exit Do
            For i = 0 To n - 1
                masuk.Add(buf(i))
                If protokol = "civ" AndAlso buf(i) = &HFD Then ProsesCiv()
                If protokol <> "civ" AndAlso buf(i) = AscW(";"c) Then ProsesTeks()
            Next
        Loop
    End Sub

    Private Sub Kirim(data As Byte())
        keluar.Write(data, 0, data.Length)
        keluar.Flush()
    End Sub

    Private Sub KirimCiv(ParamArray isi() As Byte)
        Kirim(New Byte() {&HFE, &HFE, ALAMAT_PC, alamat}.Concat(isi).Concat({CByte(&HFD)}).ToArray())
    End Sub

    ' Bingkai FE FE tujuan sumber perintah data FD; hanya yang ditujukan ke alamat radio ini.
    Private Sub ProsesCiv()
        Dim f = masuk.SkipWhile(Function(b) b = &HFE).ToList()
        masuk.Clear()
        If f.Count < 4 OrElse f(0) <> alamat Then Return
        Dim data = f.Skip(3).Take(f.Count - 4).ToArray()
        Select Case f(2)
            Case &H3 : KirimCiv(New Byte() {&H3}.Concat(KeBcd(FrekuensiHz)).ToArray())
            Case &H4 : KirimCiv(&H4, ModeCiv, &H1)
            Case &H5 : FrekuensiHz = DariBcd(data) : KirimCiv(&HFB)
            Case &H6 : ModeCiv = data(0) : KirimCiv(&HFB)
            Case Else : KirimCiv(&HFA)
        End Select
    End Sub

    Private Function KeBcd(hz As Long) As Byte()
        Dim hasil(4) As Byte
        For i = 0 To 4
            Dim dua = CInt(hz Mod 100) : hz \= 100
            hasil(i) = CByte((dua \ 10) * 16 + dua Mod 10)
        Next
        Return hasil
    End Function

    Private Function DariBcd(data As Byte()) As Long
        Dim hz As Long = 0
        For i = data.Length - 1 To 0 Step -1
            hz = hz * 100 + (data(i) >> 4) * 10 + (data(i) And &HF)
        Next
        Return hz
    End Function

    Private Sub ProsesTeks()
        Dim p = Encoding.ASCII.GetString(masuk.ToArray()).TrimEnd(";"c).Trim()
        masuk.Clear()
        Dim digit = If(protokol = "kenwood", 11, 8)
        Dim awalMode = If(protokol = "kenwood", "MD", "MD0")
        Dim jawab As String = Nothing
        If p = "FA" Then
            jawab = "FA" & FrekuensiHz.ToString().PadLeft(digit, "0"c)
        ElseIf p.StartsWith("FA") AndAlso p.Length > 2 AndAlso p.Substring(2).All(AddressOf Char.IsDigit) Then
            FrekuensiHz = Long.Parse(p.Substring(2))
        ElseIf p = awalMode Then
            jawab = awalMode & ModeTeks
        ElseIf p.StartsWith(awalMode) AndAlso p.Length = awalMode.Length + 1 Then
            ModeTeks = p.Last()
        Else
            jawab = "?"
        End If
        If jawab IsNot Nothing Then Kirim(Encoding.ASCII.GetBytes(jawab & ";"))
    End Sub
End Class
