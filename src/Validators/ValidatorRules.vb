''' <summary>
''' The rules every validator shares: a text longer than its column is cut to the column's length,
''' and a date that was never read takes the default date. Each change adds a copy of the log
''' template saying so.
''' </summary>
Friend Module ValidatorRules

    ''' <summary>Every short text column: NVARCHAR(100).</summary>
    Friend Const TEXT_LENGTH As Integer = 100
    ''' <summary>DocNumber and LicenseNumber: NVARCHAR(50).</summary>
    Friend Const NUMBER_LENGTH As Integer = 50
    ''' <summary>Book, Volume, Page and every Zip: NVARCHAR(20).</summary>
    Friend Const BOOK_PAGE_ZIP_LENGTH As Integer = 20

    ''' <summary>
    ''' Returns the value cut to length characters. When it had to be cut and logChanges is True,
    ''' adds an Invalid_Entry copy of log to logs. Nothing stays Nothing.
    ''' </summary>
    Friend Function CutToColumn(ByVal value As String, ByVal length As Integer, Optional ByVal fieldName As String = "", Optional ByVal logChanges As Boolean = True, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal log As ConversionLog = Nothing) As String
        If value Is Nothing OrElse value.Length <= length Then Return value
        Dim cut As String = value.Substring(0, length)
        If logChanges Then
            AddLogEntry(logs, log, value, cut, fieldName & " is longer than " & length & " characters",
                        fieldName & " cut to " & length & " characters", EventType.Invalid_Entry)
        End If
        Return cut
    End Function

    ''' <summary>
    ''' Returns the value, or, when it is unset (Date.MinValue, which ParseDateTime returns for a
    ''' blank or unreadable value), defaultValue read in DATE_FORMAT. The default is logged as an
    ''' Invalid_Entry written in format when logChanges is True.
    ''' </summary>
    Friend Function DateOrDefault(ByVal value As Date, ByVal format As String, ByVal defaultValue As String, ByVal fieldName As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog) As Date
        If value <> Date.MinValue Then Return value
        Dim defaultDate As Date = Date.ParseExact(defaultValue, DATE_FORMAT, Globalization.CultureInfo.InvariantCulture)
        If logChanges Then
            AddLogEntry(logs, log, String.Empty, defaultDate.ToString(format, Globalization.CultureInfo.InvariantCulture),
                        fieldName & " is missing or unreadable", "Default date used for " & fieldName, EventType.Invalid_Entry)
        End If
        Return defaultDate
    End Function

End Module
