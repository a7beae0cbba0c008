'INIファイル読み込み (GetPrivateProfileString と同じく、無ければ既定値)
Public Class ClsIni
    Private ReadOnly strFile As String

    Public Sub New(ByVal FileName As String)
        strFile = FileName
    End Sub

    ''' <summary>
    ''' Reads the whole file again on every call and matches section and key names
    ''' case-insensitively after trimming, so the first matching key wins even if a section of that
    ''' name appears twice.
    ''' </summary>
    Public Function GetProfileString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        If Not IO.File.Exists(strFile) Then Return DefaultValue
        ' Starts outside any section, so key lines above the first [section] header are never
        ' matched.
        Dim inSection As Boolean = False
        For Each line As String In IO.File.ReadAllLines(strFile)
            line = line.Trim()
            If line.StartsWith("[") Then
                inSection = String.Equals(line.Trim("["c, "]"c).Trim(), Section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso line.Contains("=") Then
                ' Splits at the first '=' only, so a value may itself hold '=': "Mode = a=b" gives
                ' "a=b".
                Dim pos As Integer = line.IndexOf("="c)
                If String.Equals(line.Substring(0, pos).Trim(), Key, StringComparison.OrdinalIgnoreCase) Then
                    Return line.Substring(pos + 1).Trim()
                End If
            End If
        Next
        Return DefaultValue
    End Function
End Class
