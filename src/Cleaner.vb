''' <summary>
''' Cleans source text before it is stored.
''' </summary>
Public Class Cleaner

    ''' <summary>
    ''' Returns the value trimmed, with every control character (tab, newline and the like) turned
    ''' into a space. Never returns Nothing. When the value changes beyond trimming, a copy of the
    ''' template log is added saying so.
    ''' </summary>
    Public Shared Function cleanText(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog) As String
        If value Is Nothing Then Return String.Empty
        Dim chars As Char() = value.ToCharArray()
        For i As Integer = 0 To chars.Length - 1
            If Char.IsControl(chars(i)) Then chars(i) = " "c
        Next
        Dim cleaned As String = New String(chars).Trim()
        If cleaned <> value.Trim() Then
            GlobalMethods.AddLogEntry(logs, log, value, cleaned, "Invalid characters", "Control characters replaced with spaces", GlobalMethods.EventType.Invalid_Entry)
        End If
        Return cleaned
    End Function

End Class
