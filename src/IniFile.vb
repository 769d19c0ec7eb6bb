''' <summary>
''' A Windows INI file: [Section] lines and Key=Value lines beneath them. Sections and keys match
''' ignoring case, as Windows INI files do; their order is kept when the file is saved.
''' </summary>
Public Class IniFile
    Private ReadOnly Sections As New Collections.Specialized.OrderedDictionary(StringComparer.OrdinalIgnoreCase)

    Public Sub Load(FileName As String, Merge As Boolean)
        If Not Merge Then Sections.Clear()
        Dim Section As String = ""
        For Each RawLine As String In IO.File.ReadAllLines(FileName)
            Dim Line As String = RawLine.Trim
            If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                Section = Line.Substring(1, Line.Length - 2).Trim
                Keys(Section)
            ElseIf Line.Contains("=") AndAlso Not Line.StartsWith(";") Then
                Dim Equals As Integer = Line.IndexOf("=")
                SetKeyValue(Section, Line.Substring(0, Equals).Trim, Line.Substring(Equals + 1).Trim)
            End If
        Next
    End Sub

    Public Function GetKeyValue(Section As String, Key As String) As String
        If Not Sections.Contains(Section) OrElse Not Keys(Section).Contains(Key) Then Return ""
        Return Keys(Section)(Key)
    End Function

    Public Sub SetKeyValue(Section As String, Key As String, Value As String)
        Keys(Section)(Key) = Value
    End Sub

    Public Sub RemoveKey(Section As String, Key As String)
        If Sections.Contains(Section) Then Keys(Section).Remove(Key)
    End Sub

    Public Sub Save(FileName As String)
        Dim Text As New Text.StringBuilder
        For Each Section As DictionaryEntry In Sections
            Text.AppendLine("[" & Section.Key & "]")
            For Each Entry As DictionaryEntry In Section.Value
                Text.AppendLine(Entry.Key & "=" & Entry.Value)
            Next
            Text.AppendLine()
        Next
        IO.File.WriteAllText(FileName, Text.ToString)
    End Sub

    ' The keys of a section, which is added when absent.
    Private Function Keys(Section As String) As Collections.Specialized.OrderedDictionary
        If Not Sections.Contains(Section) Then
            Sections.Add(Section, New Collections.Specialized.OrderedDictionary(StringComparer.OrdinalIgnoreCase))
        End If
        Return Sections(Section)
    End Function
End Class
