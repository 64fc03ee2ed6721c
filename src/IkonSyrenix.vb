' Finds the application icon once and applies it to forms. Ambil looks for three spellings of the
' icon file in the startup folder and up to three parent folders. If none loads, it uses the
' executable's associated icon. The result, even Nothing, is cached, and Pasang sets it only when
' one was found.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

' Ikon aplikasi (syrenix2.ico) untuk form-form.
Public Module IkonSyrenix
    Private ikon As Icon = Nothing
    ''' <summary>
    ''' Kept apart from ikon so that a failed search is not repeated.
    ''' </summary>
    Private sudahDicari As Boolean = False

    ' Memuat ikon sekali; bila tak ketemu, pakai ikon exe.
    Public Function Ambil() As Icon
        If sudahDicari Then Return ikon
        sudahDicari = True
        Dim dasar As String, nama As String, itk As DirectoryInfo, f As String
        For Each nama In {"syrenix2.ico", "syrenix2.ico.ico", "SYRENIX2.ico"}
            dasar = Application.StartupPath
            ' naik 0 to 3 checks the startup folder and then up to three ancestors. Every level is
            ' tried for one name before the next name is tried.
            For naik As Integer = 0 To 3
                If String.IsNullOrEmpty(dasar) Then Exit For
                f = Path.Combine(dasar, nama)
                If File.Exists(f) Then
                    Try
                        ' A file that cannot be loaded as an icon is skipped, and the search
                        ' continues.
                        ikon = New Icon(f) : Return ikon
                    Catch
                    End Try
                End If
                itk = Directory.GetParent(dasar) : If itk Is Nothing Then Exit For
                dasar = itk.FullName
            Next
        Next
        Try
            ikon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
            ikon = Nothing
        End Try
        Return ikon
    End Function

    Public Sub Pasang(ByVal f As Form)
        Dim i = Ambil()
        If i IsNot Nothing Then f.Icon = i
    End Sub

End Module
