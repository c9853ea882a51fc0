''' <summary>
''' Reads and writes a Windows-style INI file such as config.ini. Section and key names match
''' without regard to case. A missing file, section or key reads as the default; Write creates
''' what is missing or replaces the value, keeping the other lines.
''' </summary>
Public Class IniFile
    Private ReadOnly path As String

    Public Sub New(path As String)
        Me.path = path
    End Sub

    Public Function Read(section As String, key As String, defaultValue As String) As String
        Dim lines As List(Of String) = ReadLines()
        Dim keyIdx As Integer = FindKey(lines, section, key)
        If keyIdx < 0 Then Return defaultValue
        Return lines(keyIdx).Substring(lines(keyIdx).IndexOf("="c) + 1).Trim()
    End Function

    Public Sub Write(section As String, key As String, value As String)
        Dim lines As List(Of String) = ReadLines()
        Dim entry As String = key & "=" & value
        Dim keyIdx As Integer = FindKey(lines, section, key)

        If keyIdx >= 0 Then
            lines(keyIdx) = entry
        Else
            Dim sectionIdx As Integer = FindSection(lines, section)
            If sectionIdx < 0 Then
                lines.Add("[" & section & "]")
                lines.Add(entry)
            Else
                ' A new key goes after the last non-blank line of its section
                Dim lastIdx As Integer = sectionIdx
                For i As Integer = sectionIdx + 1 To lines.Count - 1
                    If lines(i).Trim().StartsWith("[") Then Exit For
                    If lines(i).Trim() <> "" Then lastIdx = i
                Next
                lines.Insert(lastIdx + 1, entry)
            End If
        End If
        IO.File.WriteAllLines(path, lines)
    End Sub

    Private Function ReadLines() As List(Of String)
        If Not IO.File.Exists(path) Then Return New List(Of String)
        Return IO.File.ReadAllLines(path).ToList()
    End Function

    ''' <summary>
    ''' Index of the "[section]" line, or -1.
    ''' </summary>
    Private Function FindSection(lines As List(Of String), section As String) As Integer
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") AndAlso
               String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Index of the "key=value" line inside the section, or -1.
    ''' </summary>
    Private Function FindKey(lines As List(Of String), section As String, key As String) As Integer
        Dim sectionIdx As Integer = FindSection(lines, section)
        If sectionIdx < 0 Then Return -1
        For i As Integer = sectionIdx + 1 To lines.Count - 1
            Dim line As String = lines(i).Trim()
            If line.StartsWith("[") Then Exit For
            Dim eqIdx As Integer = line.IndexOf("="c)
            If eqIdx > 0 AndAlso String.Equals(line.Substring(0, eqIdx).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function
End Class
