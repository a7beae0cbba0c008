'ヘッダのRFC 2047エンコード (=?charset?B?...?= / =?charset?Q?...?=) を戻す
Public Class MailHeader
    Private Const EncodedWord As String = "=\?([^?]+)\?([BbQq])\?([^?]*)\?="

    Public Shared Function Decode(ByVal field As String) As String
        '続くエンコード語の間の空白は除く
        field = Text.RegularExpressions.Regex.Replace(field, "(\?=)\s+(?==\?)", "$1")
        Return Text.RegularExpressions.Regex.Replace(field, EncodedWord, AddressOf DecodeWord)
    End Function

    ''' <summary>
    ''' Group 1 is the charset, group 2 is B or Q, and group 3 is the encoded text; the bytes are
    ''' collected first so that a character split across words still decodes.
    ''' </summary>
    Private Shared Function DecodeWord(ByVal m As Text.RegularExpressions.Match) As String
        Dim data As String = m.Groups(3).Value
        Dim bytes As New List(Of Byte)
        If m.Groups(2).Value.ToUpper() = "B" Then
            bytes.AddRange(Convert.FromBase64String(data))
        Else
            Dim i As Integer = 0
            Do While i < data.Length
                ' Decodes "=XX" as a hex byte only when two characters follow it, e.g. "=E4" gives
                ' 0xE4; otherwise the '=' is taken literally.
                If data(i) = "="c AndAlso i + 2 < data.Length Then
                    bytes.Add(Convert.ToByte(data.Substring(i + 1, 2), 16))
                    i += 3
                Else
                    ' '_' stands for a space in Q encoding; any other character is taken as its
                    ' own code unit.
                    bytes.Add(CByte(AscW(If(data(i) = "_"c, " "c, data(i)))))
                    i += 1
                End If
            Loop
        End If
        ' An unknown charset name makes GetEncoding throw, which ends the decoding of the whole
        ' field.
        Return Text.Encoding.GetEncoding(m.Groups(1).Value).GetString(bytes.ToArray())
    End Function
End Class
