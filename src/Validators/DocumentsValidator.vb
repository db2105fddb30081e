''' <summary>
''' Collects one document's values, corrects what does not fit, and builds the Document and its
''' DocumentInstrument.
''' </summary>
Public Class DocumentsValidator

    ''' <summary>
    ''' departmentID is copied to the Document unchanged and is 0 when never set.
    ''' </summary>
    Private departmentID As Integer
    Private docNumber As String
    Private recordDateTime As Date
    Private documentDate As Date
    Private notes As String
    Private book As String
    Private volume As String
    Private page As String
    Private pages As Integer
    Private filingFee As Decimal
    Private consideration As Decimal
    Private returnTo As String
    Private returnAdd1 As String
    Private returnAdd2 As String
    Private returnCity As String
    Private returnState As String
    Private returnZip As String
    Private instrumentName As String
    ''' <summary>
    ''' instrumentID is assigned only by setInstrumentName. It must run before
    ''' ValidateDocInstrument, or the DocumentInstrument links the document to instrument 0.
    ''' </summary>
    Private instrumentID As Integer

    Public Sub setDepartmentID(ByVal value As Integer)
        departmentID = value
    End Sub

    ''' <summary>The number is cut to its column in Validate, where the logs are at hand.</summary>
    Public Sub setDocNumber(ByVal value As String)
        ' The number is kept raw, neither trimmed nor cut. Validate cuts it each time it is
        ' called, so calling Validate twice cuts the same raw text twice.
        docNumber = value
    End Sub

    ''' <summary>An unset date takes defaultValue (read in DATE_FORMAT).</summary>
    Public Sub setRecordingDateTime(ByVal value As Date, ByVal format As String, ByVal defaultValue As String, Optional ByVal logChanges As Boolean = True, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal log As ConversionLog = Nothing)
        ' When a caller leaves out the optional arguments, logChanges is True while logs and log
        ' are Nothing.
        recordDateTime = DateOrDefault(value, format, defaultValue, "RecordDateTime", logChanges, logs, log)
    End Sub

    ''' <summary>The date is kept as given; an unset date stays unset.</summary>
    Public Sub setDocumentDate(ByVal value As Date, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' Unlike the recording date, no default is applied, so an unset document date reaches the
        ' Document as Date.MinValue.
        documentDate = value
    End Sub

    ''' <summary>
    ''' Keeps the name and looks up its instrument's ID (0 when unknown) for ValidateDocInstrument.
    ''' </summary>
    Public Sub setInstrumentName(ByVal con As SqlClient.SqlConnection, ByVal name As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        instrumentName = name
        ' The ID comes from GetInstID on the given connection, once for each call. The name itself
        ' does not appear in the Document or the DocumentInstrument.
        instrumentID = GetInstID(con, name)
    End Sub

    ''' <summary>Appends the text to the notes already set, one line each; an empty text adds nothing.</summary>
    Public Sub setNotes(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' Empty values are skipped, so no blank lines appear. For example, the calls "A", then "",
        ' then "B" give "A" & vbCrLf & "B".
        If String.IsNullOrEmpty(value) Then Return
        If String.IsNullOrEmpty(notes) Then
            notes = value
        Else
            ' notes is never cleared, so a validator reused for another document keeps appending
            ' to the earlier text.
            notes = notes & vbCrLf & value
        End If
    End Sub

    Public Sub setBook(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' Book, volume and page always pass True for logChanges, while the return-address setters
        ' pass the caller's flag.
        book = CutToColumn(value, BOOK_PAGE_ZIP_LENGTH, "Book", True, logs, log)
    End Sub

    Public Sub setVolume(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        volume = CutToColumn(value, BOOK_PAGE_ZIP_LENGTH, "Volume", True, logs, log)
    End Sub

    Public Sub setPage(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        page = CutToColumn(value, BOOK_PAGE_ZIP_LENGTH, "Page", True, logs, log)
    End Sub

    Public Sub setPages(ByVal value As Integer, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' pages, filingFee and consideration are stored as given, with no range check, and copied
        ' unchanged by Validate.
        pages = value
    End Sub

    Public Sub setFilingFee(ByVal value As Decimal, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        filingFee = value
    End Sub

    Public Sub setConsideration(ByVal value As Decimal, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        consideration = value
    End Sub

    Public Sub setReturnTo(ByVal value As String, Optional ByVal logChanges As Boolean = True, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal log As ConversionLog = Nothing)
        ' Because logChanges defaults to True while logs defaults to Nothing, a call with only a
        ' value still passes True for logChanges.
        returnTo = CutToColumn(value, TEXT_LENGTH, "ReturnTo", logChanges, logs, log)
    End Sub

    Public Sub setReturnAdd1(ByVal value As String, Optional ByVal logChanges As Boolean = True, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal log As ConversionLog = Nothing)
        returnAdd1 = CutToColumn(value, TEXT_LENGTH, "ReturnAdd1", logChanges, logs, log)
    End Sub

    Public Sub setReturnAdd2(ByVal value As String, Optional ByVal logChanges As Boolean = True, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal log As ConversionLog = Nothing)
        returnAdd2 = CutToColumn(value, TEXT_LENGTH, "ReturnAdd2", logChanges, logs, log)
    End Sub

    Public Sub setReturnCity(ByVal value As String, Optional ByVal logChanges As Boolean = True, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal log As ConversionLog = Nothing)
        returnCity = CutToColumn(value, TEXT_LENGTH, "ReturnCity", logChanges, logs, log)
    End Sub

    Public Sub setReturnState(ByVal value As String, Optional ByVal logChanges As Boolean = True, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal log As ConversionLog = Nothing)
        returnState = CutToColumn(value, TEXT_LENGTH, "ReturnState", logChanges, logs, log)
    End Sub

    Public Sub setReturnZip(ByVal value As String, Optional ByVal logChanges As Boolean = True, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal log As ConversionLog = Nothing)
        ' The return zip is cut to BOOK_PAGE_ZIP_LENGTH, not TEXT_LENGTH, matching the customer
        ' zip.
        returnZip = CutToColumn(value, BOOK_PAGE_ZIP_LENGTH, "ReturnZip", logChanges, logs, log)
    End Sub

    ''' <summary>Returns a new Document holding the values set; the number is cut to its column here.</summary>
    Public Function Validate(ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog) As ConversionStorage.Domain.Document
        ' DocNumber is cut here with logChanges fixed at True and the logs and template passed to
        ' Validate. The Document's DocID is not set here.
        Return New ConversionStorage.Domain.Document With {.DepartmentID = departmentID,
            .DocNumber = CutToColumn(docNumber, NUMBER_LENGTH, "DocNumber", True, logs, log), .RecordDateTime = recordDateTime,
            .DocumentDate = documentDate, .Notes = notes, .Book = book, .Volume = volume, .Page = page, .Pages = pages,
            .FilingFee = filingFee, .Consideration = consideration, .ReturnTo = returnTo, .ReturnAdd1 = returnAdd1,
            .ReturnAdd2 = returnAdd2, .ReturnCity = returnCity, .ReturnState = returnState, .ReturnZip = returnZip}
    End Function

    ''' <summary>Returns a new DocumentInstrument linking docId to the instrument set by name.</summary>
    Public Function ValidateDocInstrument(ByVal docId As Integer) As ConversionStorage.Domain.DocumentInstrument
        ' The document ID comes from the caller, not from a field, because the Document built by
        ' Validate carries no DocID.
        Return New ConversionStorage.Domain.DocumentInstrument With {.DocID = docId, .InstrumentId = instrumentID}
    End Function

End Class
