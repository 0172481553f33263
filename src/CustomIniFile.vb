''' <summary>
''' An ini file on disk: [section] lines, each followed by its key=value lines. Writes land at
''' once; a read may first reload the file, which another program may have written.
''' </summary>
Public Class CustomIniFile
    Private path As String
    Private lines As New List(Of String)

    Public Sub New(pPath As String)
        path = pPath
        load()
    End Sub

    Private Sub load()
        lines.Clear()
        If IO.File.Exists(path) Then
            lines.AddRange(IO.File.ReadAllLines(path))
        End If
    End Sub

    ' The key's line, or -1; sectionEnd gets where a new key goes, or -1 without the section.
    Private Function find(section As String, key As String, ByRef sectionEnd As Integer) As Integer
        Dim inSection As Boolean = False
        sectionEnd = -1
        For i As Integer = 0 To lines.Count - 1
            Dim l As String = lines(i).Trim()
            If l.StartsWith("[") Then
                inSection = l.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso l.Split("="c)(0).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
            If inSection AndAlso l <> "" Then
                sectionEnd = i + 1
            End If
        Next
        Return -1
    End Function

    Public Function settingsGetString(section As String, key As String, defaultValue As String, reload As Boolean) As String
        If reload Then
            load()
        End If
        Dim i As Integer = find(section, key, Nothing)
        If i < 0 Then
            Return defaultValue
        End If
        Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
    End Function

    Public Sub WriteINI(section As String, key As String, value As Object)
        Dim sectionEnd As Integer
        Dim i As Integer = find(section, key, sectionEnd)
        Dim line As String = key & "=" & CStr(value)
        If i >= 0 Then
            lines(i) = line
        ElseIf sectionEnd >= 0 Then
            lines.Insert(sectionEnd, line)
        Else
            lines.AddRange({"[" & section & "]", line})
        End If
        IO.File.WriteAllLines(path, lines)
    End Sub

    Public Sub WriteINIBool(section As String, key As String, value As Boolean)
        WriteINI(section, key, value)
    End Sub
End Class
