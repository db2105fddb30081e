' Converts one source record from the ODBC reader into a document in the destination SQL database.
' The main form's radio button decides whether a new document is inserted or an existing one is
' updated. Source fields are cleaned, parsed and handed to a DocumentsValidator, whose Validate
' builds the Document; an unknown instrument type is created along the way. In add mode a receipt
' is stored first when fees were paid, then the document, conversion key, document instrument,
' event log and fees follow. In update mode the stored document and instrument are merged with the
' new values. The shared logs list gathers this record's entries, which are stamped with the
' resulting DocID, stored and cleared.
Imports ObneLin.GlobalMethods
Imports System.Data.SqlClient
Imports System.Deployment.Application
Imports DocuProSecUtil
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController.ConversionLogProvider

Partial Module modMain

    ''' <summary>
    ''' Handles exactly one record per call; logs is expected to hold only this record's entries and
    ''' is emptied before returning, whether or not an exception occurs.
    ''' </summary>
    Public Sub ProcessDocumentRecords(ByVal odbcDataReader As Object, ByVal sqlDestConnection As SqlConnection, ByVal cmdDest As SqlCommand, ByVal status As Status, ByVal logs As List(Of ConversionLog), ByVal instMap As Dictionary(Of String, String))
        Dim validator As DocumentsValidator = New DocumentsValidator
        ' currentLog is passed as context to every cleaning and parsing helper; its DocNumber
        ' starts as "Unknown" so a failure before the number is read is still logged under a
        ' label.
        Dim currentLog As ConversionLog = New ConversionLog
        currentLog.DocNumber = "Unknown"
        currentLog.ConversionSection = ConversionSections.Documents.ToString
        Dim instrumentName As String = String.Empty
        Dim instType As String = String.Empty
        Dim instID As Integer = 0
        Dim conversionMode As String = String.Empty
        ' The mode string is compared later to choose between duplicate renaming plus insert, or
        ' lookup plus update.
        If frmMain.radAddDocs.Checked Then
            conversionMode = "Add Records"
        Else
            conversionMode = "Update Records"
        End If
        Try
            Dim docNumber As String
            docNumber = GetDataField(odbcDataReader, "DocNumber")
            docNumber = FixDocumentNumbers(docNumber)
            currentLog.DocNumber = docNumber
            ' Every lookup, insert and conversion key for this record uses department 4.
            Dim departmentID As Integer = 4
            Dim nDocID As Integer = GetDocID(sqlDestConnection, docNumber, departmentID)
            ' In add mode an existing number gets letter suffixes tried in order: LETTERS(0), then
            ' LETTERS(1), and so on, until GetDocID finds no match. If every letter is taken,
            ' Substring throws and the Catch block handles the record.
            If nDocID > 0 And conversionMode = "Add Records" Then
                Dim workingDocNum As String = docNumber
                Dim fixes = 0
                While nDocID > 0
                    docNumber = String.Concat(workingDocNum, LETTERS.Substring(fixes, 1))
                    nDocID = GetDocID(sqlDestConnection, docNumber, departmentID)
                    fixes += 1
                End While
                currentLog.DocNumber = docNumber
                Dim dupLog As New ConversionLog
                ' currentLog.DocID is not set here; every entry's DocID is overwritten with the
                ' final docId before the logs are stored.
                dupLog.DocID = currentLog.DocID
                dupLog.DocNumber = currentLog.DocNumber
                dupLog.OriginalValue = workingDocNum
                dupLog.NewValue = docNumber
                dupLog.Exception = "Duplicate Doc#"
                dupLog.InnerException = String.Empty
                dupLog.Comment = "Duplicate Doc#"
                dupLog.ConversionSection = currentLog.ConversionSection
                dupLog.Type = EventType.Duplicate_Doc_Numbers.ToString()
                logs.Add(dupLog)
            End If
            ' Cleaning happens after the duplicate check, so that lookup uses the uncleaned
            ' number, while the cleaned number is what gets validated and looked up in update
            ' mode.
            docNumber = Cleaner.cleanText(docNumber, logs, currentLog)
            validator.setDocNumber(docNumber)
            status.UpdateStatus("Processing doc " & docNumber, False)
            instrumentName = Cleaner.cleanText(GetDataField(odbcDataReader, "DocType"), logs, currentLog).ToUpper
            ' Source type "VIRTUAL BOOK" is stored under the name "VIRTUAL BOOK RP".
            If instrumentName.Equals("VIRTUAL BOOK") Then
                instrumentName = "VIRTUAL BOOK RP"
            End If
            validator.setInstrumentName(sqlDestConnection, instrumentName, True, logs, currentLog)
            instID = GetInstID(sqlDestConnection, instrumentName)
            ' An instrument name with no ID is inserted as a new instrument, registered with the
            ' validator again and looked up once more. If it still has no ID, ID 1 is used so
            ' processing can go on.
            If instID = 0 Then
                Dim instValidator As New InstrumentsValidator
                instValidator.setInstrumentName(instrumentName, logs)
                Dim newInstrument As Instrument = instValidator.Validate
                InsertInstrument(newInstrument)
                Console.WriteLine("Added new doc type: " & instrumentName & " will need added to Real Property Dept")
                validator.setInstrumentName(sqlDestConnection, instrumentName, True, logs, currentLog)
                instID = GetInstID(sqlDestConnection, instrumentName)
                If instID = 0 Then
                    instID = 1
                End If
            End If
            Dim selectedDepartment As String = frmMain.cboDepartments.Text
            validator.setDepartmentID(departmentID)
            Dim recordingDate As String = GetDataField(odbcDataReader, recordDateField)
            Dim recordingTime As String = GetDataField(odbcDataReader, recordTimeField)
            ' Date and time are joined with a space and parsed as one value against
            ' DATE_TIME_FORMAT; DEFAULT_DATE is given to the setter as its fallback.
            validator.setRecordingDateTime(ParseDateTime(recordingDate & " " & recordingTime, DATE_TIME_FORMAT,
                                           "RecordingDateTime", True, Nothing,
                                           logs, currentLog), DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, currentLog)
            Dim DocumentDate As String = GetDataField(odbcDataReader, documentDateField)
            ' A missing document date, or one starting with eight zeros, is never passed to the
            ' validator, so the document keeps whatever default the validator holds.
            If Not IsNothing(DocumentDate) AndAlso Not DocumentDate.StartsWith("00000000") Then
                validator.setDocumentDate(ParseDateTime(DocumentDate, DATE_FORMAT,
                                           "DocumentDate", True, Nothing,
                                           logs, currentLog), True, logs, currentLog)
            End If
            ' Each fee defaults to 0 when it cannot be parsed, then the five are summed. For
            ' example 10.00, 5.00, 0, 0, 0 gives a filing fee of 15.00.
            Dim fee1 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField1), feeField1, True, 0D, logs, currentLog)
            Dim fee2 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField2), feeField2, True, 0D, logs, currentLog)
            Dim fee3 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField3), feeField3, True, 0D, logs, currentLog)
            Dim fee4 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField4), feeField4, True, 0D, logs, currentLog)
            Dim fee5 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField5), feeField5, True, 0D, logs, currentLog)
            Dim totalFees As Decimal = fee1 + fee2 + fee3 + fee4 + fee5
            validator.setFilingFee(totalFees, logs, currentLog)
            validator.setConsideration(ParseDecimal(GetDataField(odbcDataReader, considerationField) _
                , considerationField, True, 0D, logs, currentLog), True, logs, currentLog)
            Dim book As String = GetDataField(odbcDataReader, docBookField)
            Dim volume As String = GetDataField(odbcDataReader, docVolField)
            Dim page As String = Nothing
            Dim pageLetter As String = String.Empty

            ' "00000" marks an empty volume or page. The book reference is set only if at least
            ' one of them is left non-empty.
            If volume.Equals("00000") Then
                volume = ""
            End If
            page = GetDataField(odbcDataReader, docPageField)
            If page.Equals("00000") Then
                page = ""
            End If
            If Not String.IsNullOrEmpty(volume) Or Not String.IsNullOrEmpty(page) Then
                ' Leading zeros are stripped, so "00123" becomes "123"; an all-zero book becomes
                ' an empty string.
                book = book.TrimStart("0"c)
                volume = volume.TrimStart("0"c)
                page = page.TrimStart("0"c)
                validator.setBook(volume, logs, currentLog)
                validator.setVolume(book, logs, currentLog)
                pageLetter = GetDataField(odbcDataReader, docPageLetterField)
                ' A page letter, when present, is appended directly to the page, such as page "12"
                ' with letter "A" giving "12A".
                If String.IsNullOrEmpty(pageLetter) Then
                    validator.setPage(page, logs, currentLog)
                Else
                    validator.setPage(String.Concat(page, pageLetter), logs, currentLog)
                End If
            End If
            validator.setPages(ParseInteger(GetDataField(odbcDataReader, "NumPages"), "NumPages", True, 0, logs, currentLog), True, logs, currentLog)
            validator.setNotes(GetDataField(odbcDataReader, docNotesField), logs, currentLog)
            Dim document As Document = validator.Validate(logs, currentLog)
            Dim docId As Integer
            ' The amount paid is read from the validated document, so it reflects what
            ' setFilingFee kept rather than the raw sum.
            Dim amountPaid As Decimal = document.FilingFee
            Dim documentID As String
            If conversionMode = "Update Records" Then
                ' The document is looked up again by its cleaned number. If none is found, nothing
                ' is updated and the logs are stored with DocID 0.
                docId = GetDocID(sqlDestConnection, docNumber, departmentID)
                If docId > 0 Then
                    Dim docInstrumentID As Integer = GetDocInstrumentID(sqlDestConnection, docId)
                    Dim doc As Domain.Document = DataController.Documents.GetDocument(docNumber, departmentID)
                    ' The new values are merged into the stored document and stored instrument
                    ' rather than replacing them, then both are written back.
                    doc = UpdateExistingDocFields(doc, document)
                    DataController.Documents.UpdateDocument(doc)

                    Dim docInstrument As DocumentInstrument = validator.ValidateDocInstrument(docId)

                    Dim storedDocInstrument As DocumentInstrument = DataController.DocumentInstruments.GetDocInstrument(docInstrumentID)
                    storedDocInstrument = UpdateExistingDocInstrumentFields(storedDocInstrument, docInstrument)
                    DataController.DocumentInstruments.UpdateDocumentInstrument(storedDocInstrument)
                    ' Receipt items and transactions are adjusted only for a positive fee, against
                    ' the receipt already linked to the stored document.
                    If amountPaid > 0 Then
                        UpdateConvertedReceiptItems(sqlDestConnection, docId, doc.ReceiptID, docInstrument.InstrumentId, amountPaid)
                        UpdateConvertedTransactions(sqlDestConnection, docId, doc.ReceiptID, amountPaid)
                    End If
                End If
            Else
                Dim newRecordID As Integer = 0
                Dim recNumber As String = String.Empty
                If amountPaid > 0 Then
                    ' Need to create a receipt
                    Dim nextRecPos As Integer = GetReceiptCount(sqlDestConnection) + 1
                    recNumber = "CO" & nextRecPos.ToString.PadLeft(6, "0"c)

                    Dim newReceipt = New Receipt With {.ReceiptNumber = recNumber, .ReceiptDateTime = document.RecordDateTime, .CreateDateTime = Now(), .Amount = amountPaid}

                    ' The receipt is stored before the document so its new ID can be put on the
                    ' document before the insert.
                    DataController.receipt.StoreReceipt(newReceipt)
                    newRecordID = GetNewRecordID(sqlDestConnection, "Receipts")
                    document.ReceiptID = newRecordID
                End If
                ' Everything below depends on the document insert reporting a positive result.
                ' Otherwise docId stays 0 and the logs are stored with that value.
                If InsertDocRecord(sqlDestConnection, document) > 0 Then
                    docId = GetNewRecordID(sqlDestConnection, "Documents")

                    ' The conversion key links the new docId to the source image link value for
                    ' this department.
                    documentID = GetDataField(odbcDataReader, docImageLinkField)
                    Dim docKey As ConversionKey = New ConversionKey With {.DocID = docId, .DocumentID = documentID, .Department = departmentID.ToString(), .AttachmentID = String.Empty}
                    DataController.ConversionKeyProvider.StoreConversionKey(docKey)

                    Dim docInstrument As DocumentInstrument = validator.ValidateDocInstrument(docId)
                    DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)
                    ' The event log uses currentLog.DocNumber, which holds the number after any
                    ' duplicate suffix.
                    InsertEventLogs(sqlDestConnection, docId, currentLog.DocNumber, 1, 0)

                    If amountPaid > 0 Then
                        ' Fees are recorded against the receipt created above, whose ID is
                        ' newRecordID.
                        InsertFees(sqlDestConnection, newRecordID, docId, docInstrument.InstrumentId, departmentID, amountPaid)
                    End If
                End If
            End If
            If logs.Any Then
                ' Every entry gathered for this record gets the final docId, which is 0 when no
                ' document was found or inserted.
                For Each log As ConversionLog In logs
                    log.DocID = docId
                Next
                DataController.ConversionLogProvider.StoreConversionLogs(logs)
                ' The list is cleared so the next record's call starts with no entries.
                logs.Clear()
            End If
        Catch ex As Exception
            ' The exception is logged with DocID 0. Entries already added to logs are stored as
            ' they are and cleared, so the next record starts with an empty list.
            WriteConversionLog(0, currentLog.DocNumber, instrumentName, instType, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred creating document record", ConversionSections.Documents.ToString(), EventType.Exception.ToString())
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End Try

    End Sub

End Module
