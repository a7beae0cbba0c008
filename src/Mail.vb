'RETRの応答 (+OK行、ヘッダ、空行、本文、終端の.行) を分解したメール
Public Class Mail
    Private ReadOnly Fields As New List(Of String)
    Public ReadOnly Body As New MailBody

    Public Sub New(ByVal response As String)
        Dim lines As String() = response.Split(New String() {vbCrLf}, StringSplitOptions.None)
        ' Starts at 1 to skip the +OK status line; the header loop stops at the first empty line.
        Dim i As Integer = 1
        'ヘッダ (折り返し行は前の行へ続ける)
        Do While i < lines.Length AndAlso lines(i) <> ""
            If lines(i).StartsWith(" ") Or lines(i).StartsWith(vbTab) Then
                ' A folded line is appended to the previous field with its leading space or tab
                ' kept, without its line break.
                Fields(Fields.Count - 1) &= lines(i)
            Else
                Fields.Add(lines(i))
            End If
            i += 1
        Loop
        '本文 (終端の.行まで、ドットスタッフィングを戻す)
        Dim text As New Text.StringBuilder()
        ' i + 1 skips the blank separator line; if the headers run to the end, the loop does not
        ' run and Text is empty.
        For i = i + 1 To lines.Length - 1
            If lines(i) = "." Then Exit For
            ' One leading dot is removed, so "..x" becomes ".x", and each kept line ends with CRLF
            ' again.
            text.Append(If(lines(i).StartsWith("."), lines(i).Substring(1), lines(i)) & vbCrLf)
        Next
        Body.Text = text.ToString()
    End Sub

    '指定した名前のヘッダを "Name: value" のまま全て返す
    Public Function Header(ByVal name As String) As String()
        ' Matches the prefix "name:" case-insensitively and returns every occurrence still
        ' undecoded, e.g. "Subject: =?UTF-8?B?...?=".
        Return Fields.Where(Function(f) f.StartsWith(name & ":", StringComparison.OrdinalIgnoreCase)).ToArray()
    End Function
End Class

Public Class MailBody
    Public Text As String
End Class
