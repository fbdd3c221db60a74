Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Reads and writes one INI file of "[section]" and "key=value" lines. Every call reads the file
''' again, so changes made by other programs (the shared menu request) are seen at once.
''' </summary>
Public Class CustomIniFile

    Public path As String

    ''' <summary>An empty path is the script's own .\scripts\&lt;script name&gt;.ini.</summary>
    Sub New(sPath As String)
        If sPath = "" Then sPath = ".\scripts\" & THelper.getScriptname() & ".ini"
        path = sPath
    End Sub

    ' Returns Nothing when the key is missing.
    Private Function readValue(key As String, section As String) As String
        ' A missing file is treated like a missing key, so callers fall back to their default
        ' without the file being created here.
        If Not File.Exists(path) Then Return Nothing
        Dim inSection As Boolean = False
        For Each line As String In File.ReadAllLines(path)
            Dim l As String = line.Trim()
            If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                ' Each header line switches inSection on or off, so keys are searched in every
                ' block with a matching name, in file order, and the first match wins.
                inSection = String.Equals(l.Substring(1, l.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso l.Contains("=") Then
                Dim p As Integer = l.IndexOf("="c)
                ' The line is split at its first '=', so a value may itself contain '='. For
                ' example, "cmd = a=b" gives key "cmd" and value "a=b". Key names match regardless
                ' of case and surrounding spaces.
                If String.Equals(l.Substring(0, p).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return l.Substring(p + 1).Trim()
            End If
        Next
        Return Nothing
    End Function

    Public Sub WriteINI(key As String, section As String, value As String)
        Dim lines As New List(Of String)
        If File.Exists(path) Then lines.AddRange(File.ReadAllLines(path))
        Dim sectionLine As Integer = -1
        Dim insertAt As Integer = -1
        For n As Integer = 0 To lines.Count - 1
            Dim l As String = lines(n).Trim()
            If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                ' Scanning stops at the next header after the matched section, so only the first
                ' block with that name is updated or extended.
                If sectionLine >= 0 Then Exit For
                If String.Equals(l.Substring(1, l.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase) Then sectionLine = n : insertAt = n + 1
            ElseIf sectionLine >= 0 AndAlso l.Contains("=") Then
                If String.Equals(l.Substring(0, l.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    ' The replaced line is rebuilt from the given key, so the old spacing and key
                    ' casing are lost.
                    lines(n) = key & "=" & value
                    File.WriteAllLines(path, lines)
                    Return
                End If
                ' insertAt follows the last key=value line of the section. For example, with the
                ' header at 0, pairs at 1 and 2 and a blank line at 3, the new pair goes in at 3,
                ' before the blank line.
                insertAt = n + 1
            End If
        Next
        ' A missing section is appended at the end of the file, with the key directly after it.
        If sectionLine < 0 Then
            lines.Add("[" & section & "]")
            insertAt = lines.Count
        End If
        lines.Insert(insertAt, key & "=" & value)
        Dim dir As String = System.IO.Path.GetDirectoryName(path)
        ' A bare file name has an empty directory part, so no folder is created for it.
        If dir <> "" AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        File.WriteAllLines(path, lines)
    End Sub

    Public Sub WriteINIBool(key As String, section As String, value As Boolean)
        WriteINI(key, section, If(value, "1", "0"))
    End Sub

    ''' <summary>With bWriteDefault, a missing key is written with the default.</summary>
    Public Function settingsGetString(key As String, section As String, sDefault As String, bWriteDefault As Boolean) As String
        Dim v As String = readValue(key, section)
        If v Is Nothing Then
            ' Writing the default makes the key appear in the file the first time it is read.
            If bWriteDefault Then WriteINI(key, section, sDefault)
            Return sDefault
        End If
        Return v
    End Function

    ' Keys are stored by name ("N", "LControlKey"); a number is taken as the key code.
    Public Function settingsGetKey(key As String, section As String, kDefault As Keys, bWriteDefault As Boolean) As Keys
        Dim v As String = settingsGetString(key, section, kDefault.ToString(), bWriteDefault)
        Dim k As Keys
        ' Matching ignores case. A value that cannot be parsed gives kDefault but stays in the
        ' file unchanged.
        If [Enum].TryParse(v, True, k) Then Return k
        Return kDefault
    End Function

    Public Function settingsGetDouble(key As String, section As String, dDefault As Double, bWriteDefault As Boolean) As Double
        ' The invariant culture is used both to write the default and to parse, so "1.5" reads the
        ' same on any system locale.
        Dim v As String = settingsGetString(key, section, dDefault.ToString(Globalization.CultureInfo.InvariantCulture), bWriteDefault)
        Dim d As Double
        If Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return dDefault
    End Function

    Public Function settingsGetInt32(key As String, section As String, iDefault As Integer, bWriteDefault As Boolean) As Integer
        Dim v As String = settingsGetString(key, section, CStr(iDefault), bWriteDefault)
        Dim i As Integer
        ' A value outside the Integer range, such as "3000000000", fails to parse and returns
        ' iDefault.
        If Integer.TryParse(v, i) Then Return i
        Return iDefault
    End Function
End Class
