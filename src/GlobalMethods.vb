''' <summary>
''' Shared enums and helpers of the conversions: reading source fields, parsing with defaults,
''' and the conversion log.
''' </summary>
Public Module GlobalMethods

    ''' <summary>Party types stored as text by the Military and Commissioners' Minutes sections.</summary>
    Public Const GrantorPartyType As String = "1"
    Public Const GranteePartyType As String = "2"

    Public Enum CopyOrMoveImage
        CopyOverwrite
        CopySkip
        Move
    End Enum

    ''' <summary>The names are stored in the conversion log as they are spelled here.</summary>
    Public Enum ConversionSections
        Instruments
        Customers
        Documents
        Parties
        Legals
        Images
        Birth
        Death
        Brands
        Marriage
        ComissionersMinutes
        Military
    End Enum

    Public Enum EventType
        Recorded = 1
        Exception
        Too_Many_Names
        Invalid_Entry
        Duplicate_Doc_Numbers
        File_Not_Found
    End Enum

    Public Enum PartyTypes
        Groom = 1
        Bride = 2
    End Enum

    ''' <summary>
    ''' Adds to logs a copy of the template log (its DocID, DocNumber and section) holding the
    ''' given values. Does nothing when logs is Nothing.
    ''' </summary>
    Public Sub AddLogEntry(ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog, ByVal originalValue As String, ByVal newValue As String, ByVal exception As String, ByVal comment As String, ByVal type As EventType)
        If logs Is Nothing Then Return
        If log Is Nothing Then log = New ConversionLog
        logs.Add(New ConversionLog With {.DocID = log.DocID, .DocNumber = log.DocNumber, .OriginalValue = originalValue,
                 .NewValue = newValue, .Exception = exception, .InnerException = String.Empty, .Comment = comment,
                 .ConversionSection = log.ConversionSection, .Type = type.ToString()})
    End Sub

    ''' <summary>
    ''' Returns the trimmed text of a source field, or "" for an empty or unknown field name or a
    ''' null value. Never throws. The reader is an OdbcDataReader or any late-bound reader.
    ''' </summary>
    Public Function GetDataField(ByVal reader As Object, ByVal fieldName As String) As String
        If String.IsNullOrEmpty(fieldName) Then Return String.Empty
        Try
            Dim value As Object = reader(fieldName)
            If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
            Return value.ToString().Trim()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns a source field as an Integer, or 0 when it is empty or not a whole number.
    ''' </summary>
    Public Function getDataFieldAsInteger(ByVal reader As Object, ByVal fieldName As String) As Integer
        Dim result As Integer = 0
        Integer.TryParse(GetDataField(reader, fieldName), result)
        Return result
    End Function

    ''' <summary>
    ''' Parses a date exactly in the given format (invariant culture). A "yyyyMMdd HHmm" value whose
    ''' time is blank ("20010315 ") gives the date at midnight. A blank value returns the default
    ''' (defaultValue, else Date.MinValue); an unreadable one returns the default and, when
    ''' logInvalid is True, logs the field with a copy of the template.
    ''' </summary>
    Public Function ParseDateTime(ByVal value As String, ByVal format As String, ByVal fieldName As String, Optional ByVal logInvalid As Boolean = True, Optional ByVal defaultValue As Object = Nothing, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal log As ConversionLog = Nothing) As Date
        Dim result As Date = If(defaultValue Is Nothing, Date.MinValue, CDate(defaultValue))
        If String.IsNullOrWhiteSpace(value) Then Return result

        ' A date-time format also accepts its date part alone, for a blank time.
        Dim formats As New List(Of String) From {format}
        If format.Contains(" ") Then formats.Add(format.Substring(0, format.IndexOf(" "c)))

        Dim parsed As Date
        If Date.TryParseExact(value.Trim(), formats.ToArray(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then
            Return parsed
        End If
        If logInvalid Then
            AddLogEntry(logs, log, value, If(result = Date.MinValue, String.Empty, result.ToString(format, Globalization.CultureInfo.InvariantCulture)),
                        "Invalid date", fieldName & " is not a date in the format " & format, EventType.Invalid_Entry)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Parses a whole number. A blank value returns defaultValue; an unreadable one returns
    ''' defaultValue and, when logInvalid is True, logs the field with a copy of the template.
    ''' </summary>
    Public Function ParseInteger(ByVal value As String, ByVal fieldName As String, ByVal logInvalid As Boolean, ByVal defaultValue As Integer, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog) As Integer
        If String.IsNullOrWhiteSpace(value) Then Return defaultValue
        Dim result As Integer
        If Integer.TryParse(value.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, result) Then
            Return result
        End If
        If logInvalid Then
            AddLogEntry(logs, log, value, defaultValue.ToString(), "Invalid number", fieldName & " is not a whole number", EventType.Invalid_Entry)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Parses a decimal number such as a fee. A blank value returns defaultValue; an unreadable one
    ''' returns defaultValue and, when logInvalid is True, logs the field with a copy of the template.
    ''' </summary>
    Public Function ParseDecimal(ByVal value As String, ByVal fieldName As String, ByVal logInvalid As Boolean, ByVal defaultValue As Decimal, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog) As Decimal
        If String.IsNullOrWhiteSpace(value) Then Return defaultValue
        Dim result As Decimal
        If Decimal.TryParse(value.Trim(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, result) Then
            Return result
        End If
        If logInvalid Then
            AddLogEntry(logs, log, value, defaultValue.ToString(Globalization.CultureInfo.InvariantCulture), "Invalid number", fieldName & " is not a number", EventType.Invalid_Entry)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Changes a trailing "LL" to ".5", e.g. "1234LL" becomes "1234.5". Other numbers, and "",
    ''' are returned unchanged.
    ''' </summary>
    Public Function FixDocumentNumbers(ByVal docNumber As String) As String
        If String.IsNullOrEmpty(docNumber) Then Return String.Empty
        If docNumber.EndsWith("LL") Then
            Return docNumber.Substring(0, docNumber.Length - 2) & ".5"
        End If
        Return docNumber
    End Function

    ''' <summary>
    ''' Stores one conversion log entry at once.
    ''' </summary>
    Public Sub WriteConversionLog(ByVal docID As Integer, ByVal docNumber As String, ByVal originalValue As String, ByVal newValue As String, ByVal exception As String, ByVal innerException As String, ByVal comment As String, ByVal section As String, ByVal type As String)
        Dim log As New ConversionLog With {.DocID = docID, .DocNumber = docNumber, .OriginalValue = originalValue,
            .NewValue = newValue, .Exception = exception, .InnerException = innerException, .Comment = comment,
            .ConversionSection = section, .Type = type}
        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(New List(Of ConversionLog) From {log})
    End Sub

    ''' <summary>
    ''' Copies or moves a Book Vault image file to its destination path.
    ''' </summary>
    Public Sub StoreBookVaultImage(ByVal src As String, ByVal dest As String, ByVal mode As CopyOrMoveImage)
        CopyOrMoveFile(src, dest, mode)
    End Sub

    ''' <summary>
    ''' Copies or moves a Historical Index image file to its destination path.
    ''' </summary>
    Public Sub StoreHistoricalIndexImage(ByVal src As String, ByVal dest As String, ByVal mode As CopyOrMoveImage)
        CopyOrMoveFile(src, dest, mode)
    End Sub

    ''' <summary>
    ''' Moves or copies a file as SetAndMoveImages does: Move moves it; CopySkip copies without
    ''' overwriting and keeps an existing file; CopyOverwrite copies over an existing file. A failed
    ''' move, skipped copy or failed overwrite is written to the main window's log.
    ''' </summary>
    Private Sub CopyOrMoveFile(ByVal src As String, ByVal dest As String, ByVal mode As CopyOrMoveImage)
        Dim fileName As String = IO.Path.GetFileName(dest)
        If mode = CopyOrMoveImage.Move Then
            Try
                IO.File.Move(src, dest)
            Catch ex As Exception
                frmMain.WriteLogEntry(fileName & " image file already exists")
            End Try
        ElseIf mode = CopyOrMoveImage.CopySkip Then
            Try
                IO.File.Copy(src, dest, False)
            Catch ex As Exception
                frmMain.WriteLogEntry(fileName & " image file already exists")
            End Try
        ElseIf IO.File.Exists(dest) Then
            Try
                IO.File.Copy(src, dest, True)
            Catch ex As Exception
                frmMain.WriteLogEntry("Overwriting file " & fileName)
            End Try
        Else
            IO.File.Copy(src, dest, True)
        End If
    End Sub

End Module
