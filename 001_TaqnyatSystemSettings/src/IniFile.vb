''' <summary>
''' Startup.ini, read and written in managed code: "[section]" lines, each followed by its
''' "key=value" lines. A line splits at its first "=", since stored Base64 values may end in "=".
''' A missing file, section or key reads as "".
''' </summary>
Public Class IniFile
    Private ReadOnly path As String

    Public Sub New(ByVal path As String)
        Me.path = path
    End Sub

    Public Function ReadValue(ByVal section As String, ByVal key As String) As String
        If Not File.Exists(path) Then Return ""
        Dim lines As String() = File.ReadAllLines(path)
        Dim index As Integer = Find(lines, section, key, Nothing)
        If index < 0 Then Return ""
        Return lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim
    End Function

    Public Sub WriteValue(ByVal section As String, ByVal key As String, ByVal value As String)
        Dim lines As New List(Of String)
        If File.Exists(path) Then lines.AddRange(File.ReadAllLines(path))
        Dim insertAt As Integer
        Dim index As Integer = Find(lines, section, key, insertAt)
        If index >= 0 Then
            lines(index) = key & "=" & value
        ElseIf insertAt >= 0 Then
            lines.Insert(insertAt, key & "=" & value)
        Else
            lines.Add("[" & section & "]")
            lines.Add(key & "=" & value)
        End If
        File.WriteAllLines(path, lines)
    End Sub

    ''' <summary>
    ''' Returns the line that holds key in section, or -1. insertAt is where a new key of that
    ''' section goes, -1 when the section is missing. Names compare without case, as in Windows.
    ''' </summary>
    Private Shared Function Find(ByVal lines As IList(Of String), ByVal section As String, ByVal key As String, ByRef insertAt As Integer) As Integer
        Dim current As String = Nothing
        insertAt = -1
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                current = line.Substring(1, line.Length - 2).Trim
                If String.Equals(current, section, StringComparison.OrdinalIgnoreCase) Then insertAt = i + 1
            ElseIf String.Equals(current, section, StringComparison.OrdinalIgnoreCase) AndAlso line <> "" Then
                Dim equals As Integer = line.IndexOf("="c)
                If equals > 0 AndAlso String.Equals(line.Substring(0, equals).Trim, key, StringComparison.OrdinalIgnoreCase) Then Return i
                insertAt = i + 1
            End If
        Next
        Return -1
    End Function
End Class
