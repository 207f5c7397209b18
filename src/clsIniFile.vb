''' <summary>
''' Looks up Key inside Section of an INI-style text file, matching both case-insensitively. It
''' returns the trimmed text after the first '=' of the first match, or DefaultValue when nothing
''' matches.
''' </summary>
Public Class clsIniFile
    Public Function ReadString(Key As String, DefaultValue As String, Section As String, FileName As String) As String
        Dim bTrongMuc As Boolean = False
        For Each sDong In IO.File.ReadAllLines(FileName)
            sDong = sDong.Trim
            If sDong.StartsWith("[") Then
                bTrongMuc = String.Equals(sDong.Trim("["c, "]"c), Section, StringComparison.OrdinalIgnoreCase)
            ElseIf bTrongMuc AndAlso sDong.Contains("=") AndAlso String.Equals(sDong.Split("="c)(0).Trim, Key, StringComparison.OrdinalIgnoreCase) Then
                ' Cutting only at the first '=' keeps any later '=' as part of the value.
                Return sDong.Substring(sDong.IndexOf("="c) + 1).Trim
            End If
        Next
        Return DefaultValue
    End Function
End Class
