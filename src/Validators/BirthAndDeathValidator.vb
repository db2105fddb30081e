''' <summary>
''' Collects one birth or death record's values and builds its BirthAndDeath row.
''' </summary>
Public Class BirthAndDeathValidator

    ''' <summary>
    ''' docID is stored as given, with no range check, and Validate copies it straight into the row,
    ''' so a validator whose setDocID is never called builds a row with DocID 0.
    ''' </summary>
    Private docID As Integer
    Private recordType As String
    Private firstName As String
    Private middleName As String
    Private lastName As String
    Private motherName As String
    Private fatherName As String
    Private birthDate As Date
    ''' <summary>
    ''' Both dates are Date fields, so one that no setter assigns stays at the Date default,
    ''' Date.MinValue, and Validate copies it unchanged.
    ''' </summary>
    Private deathDate As Date

    Public Sub setDocID(ByVal value As Integer)
        docID = value
    End Sub

    ''' <summary>"Birth" or "Death".</summary>
    Public Sub setRecordType(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' The value is not compared with "Birth" or "Death"; any text goes through CutToColumn the
        ' same way the names do.
        recordType = CutToColumn(value, TEXT_LENGTH, "RecordType", logChanges, logs, log)
    End Sub

    Public Sub setFirstName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' Each name setter passes CutToColumn the column's name as text, together with the
        ' caller's logChanges flag, logs list and template log. The same TEXT_LENGTH limit applies
        ' to all five name fields.
        firstName = CutToColumn(value, TEXT_LENGTH, "FirstName", logChanges, logs, log)
    End Sub

    Public Sub setMiddleName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        middleName = CutToColumn(value, TEXT_LENGTH, "MiddleName", logChanges, logs, log)
    End Sub

    Public Sub setLastName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        lastName = CutToColumn(value, TEXT_LENGTH, "LastName", logChanges, logs, log)
    End Sub

    Public Sub setMotherName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        motherName = CutToColumn(value, TEXT_LENGTH, "MotherName", logChanges, logs, log)
    End Sub

    Public Sub setFatherName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        fatherName = CutToColumn(value, TEXT_LENGTH, "FatherName", logChanges, logs, log)
    End Sub

    ''' <summary>An unset date takes defaultValue (read in DATE_FORMAT).</summary>
    Public Sub setBirthDate(ByVal value As Date, ByVal format As String, ByVal defaultValue As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' The birth date and the death date both go through DateOrDefault, differing only in the
        ' field name passed. A change to how dates or defaults are handled there reaches both
        ' fields, and DocumentsValidator's recording date as well.
        birthDate = DateOrDefault(value, format, defaultValue, "BirthDate", logChanges, logs, log)
    End Sub

    ''' <summary>An unset date takes defaultValue (read in DATE_FORMAT).</summary>
    Public Sub setDeathDate(ByVal value As Date, ByVal format As String, ByVal defaultValue As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        deathDate = DateOrDefault(value, format, defaultValue, "DeathDate", logChanges, logs, log)
    End Sub

    ''' <summary>Returns a new BirthAndDeath holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.BirthAndDeath
        ' Each call builds a fresh BirthAndDeath, but no field is cleared afterwards. A validator
        ' reused for the next record keeps any value that record's setters do not overwrite.
        Return New ConversionStorage.Domain.BirthAndDeath With {.DocID = docID, .RecordType = recordType, .FirstName = firstName,
            .MiddleName = middleName, .LastName = lastName, .MotherName = motherName, .FatherName = fatherName,
            .BirthDate = birthDate, .DeathDate = deathDate}
    End Function

End Class
