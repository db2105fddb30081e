''' <summary>
''' Collects one marriage license and builds its MarriageLicenses row.
''' </summary>
Public Class MarriageLicensesValidator

    Private licenseNumber As String
    Private recordedDate As Date
    Private applicationDate As Date
    Private marriageDate As Date
    Private mailToStreet As String
    Private mailToCity As String
    Private mailToState As Integer
    Private mailToZip As String
    Private recordedDocID As Integer

    ''' <summary>No logs are passed, so a number too long for its column is cut without an entry.</summary>
    Public Sub setLicenseNumber(ByVal value As String)
        licenseNumber = CutToColumn(value, NUMBER_LENGTH)
    End Sub

    ''' <summary>An unset date takes defaultValue (read in DATE_FORMAT).</summary>
    Public Sub setRecordedDate(ByVal value As Date, ByVal format As String, ByVal defaultValue As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        recordedDate = DateOrDefault(value, format, defaultValue, "RecordedDate", logChanges, logs, log)
    End Sub

    ''' <summary>An unset date takes defaultValue (read in DATE_FORMAT).</summary>
    Public Sub setApplicationDate(ByVal value As Date, ByVal format As String, ByVal defaultValue As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        applicationDate = DateOrDefault(value, format, defaultValue, "ApplicationDate", logChanges, logs, log)
    End Sub

    ''' <summary>The marriage date. An unset date takes defaultValue (read in DATE_FORMAT).</summary>
    Public Sub setMarrigeDate(ByVal value As Date, ByVal format As String, ByVal defaultValue As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        marriageDate = DateOrDefault(value, format, defaultValue, "MarriageDate", logChanges, logs, log)
    End Sub

    Public Sub setMailToStreet(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        mailToStreet = CutToColumn(value, TEXT_LENGTH, "MailToStreet", logChanges, logs, log)
    End Sub

    Public Sub setMailToCity(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        mailToCity = CutToColumn(value, TEXT_LENGTH, "MailToCity", logChanges, logs, log)
    End Sub

    ''' <summary>The States row's ID, as GetStateID found it.</summary>
    Public Sub setMailToState(ByVal stateID As Integer, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        mailToState = stateID
    End Sub

    Public Sub setMailToZip(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        mailToZip = CutToColumn(value, BOOK_PAGE_ZIP_LENGTH, "MailToZip", logChanges, logs, log)
    End Sub

    Public Sub setRecordedDocID(ByVal value As Integer)
        recordedDocID = value
    End Sub

    ''' <summary>Returns a new MarriageLicense holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.MarriageLicense
        Return New ConversionStorage.Domain.MarriageLicense With {.LicenseNumber = licenseNumber, .RecordedDate = recordedDate,
            .ApplicationDate = applicationDate, .MarriageDate = marriageDate, .MailToStreet = mailToStreet,
            .MailToCity = mailToCity, .MailToState = mailToState, .MailToZip = mailToZip, .RecordedDocID = recordedDocID}
    End Function

End Class
