' Converts birth and death index rows from an ODBC source into document and birth/death records in
' the destination SQL Server database. ConvertDeath reads the image folder and copy mode from the
' main form and the resource path from the Options table. It preloads death notes and party names
' keyed by image id, then streams the death index and passes each row, with its matched names and
' notes, to ProcessDeath. ProcessBirth does the same per-row work for a birth row it is handed.
' Each per-row method builds and inserts a Document, records its conversion key and instrument,
' then stores a BirthAndDeath record built from the split party name and optionally processes
' images. Logs gather in the caller's shared list and are stored and cleared several times, so the
' list is empty on return.
Imports System.Net.Mail
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports ConversionReview.DataController
Imports ConversionReview.Domain
Imports DocuProSecUtil
Partial Module modMain
    'put shared constants here


    'constants

    'common fields (Birth/Death Tables)

    'Death constants
    Private Const deathDeceasedName As String = "Deceased"
    ''' <summary>
    ''' Keys into the per-document name dictionary; Deceased and DeceasedAka are the two entries a
    ''' normal death record carries.
    ''' </summary>
    Private Const deathDeceasedAkaName As String = "DeceasedAka"
    ''' <summary>
    ''' Child, Father and Mother are the three entries a normal birth record carries, which is why
    ''' ProcessBirth treats a count above three as an added error entry.
    ''' </summary>
    Private Const birthChildName As String = "Child"
    Private Const birthFatherName As String = "Father"
    Private Const birthMotherName As String = "Mother"

#Region "Methods"

    ''' <summary>
    ''' Converts one birth row at the reader's current position: builds and inserts the Document,
    ''' then the birth record, then images. docNames, docAddresses and docNotes are the pre-matched
    ''' side data for this row and may be Nothing. imageSourcePath, destinationPath and
    ''' imageCopyMoveType are module-level fields this method never assigns, so they must be set
    ''' before it runs.
    ''' </summary>
    Public Sub ProcessBirth(ByVal odbcDataReader As OdbcDataReader,
                            ByVal conSrc As OdbcConnection,
                            ByVal conDest As SqlConnection,
                            ByVal convertingImages As Boolean,
                            ByVal logs As List(Of ConversionLog),
                            ByVal docAddresses As Dictionary(Of String, String),
                            ByVal docNames As Dictionary(Of String, String),
                            ByVal docNotes As List(Of String))
        Dim birthOrDeathValidator As New BirthAndDeathValidator
        Dim sqlCommand As SqlCommand
        Dim odbcCommand As OdbcCommand
        Dim documentValidator As New DocumentsValidator
        Dim deptId As Integer
        ' Stays 0 unless the document insert succeeds, so logs written after a failed insert carry
        ' DocID 0.
        Dim docId As Integer = 0
        ' DocNumber starts as "Unknown" so a failure before the number is read still produces a
        ' log entry; it is replaced once the cleaned number is known.
        Dim generalLog As ConversionLog = New ConversionLog With {.DocNumber = "Unknown", .ConversionSection = ConversionSections.Birth.ToString()}

        'sql
        Dim birthOrDeath As ConversionStorage.Domain.BirthAndDeath

        'Document
        Dim document As Document

        Dim recordingDateTime As DateTime
        Dim birthDate As DateTime
        Dim dateString As String
        Dim timeString As String

        Dim book As String
        Dim page As String
        Dim volume As String
        Dim pageLetter As String

        odbcCommand = New OdbcCommand
        sqlCommand = New SqlCommand
        odbcCommand.Connection = conSrc
        sqlCommand.Connection = conDest

        deptId = 0

        Try
            Dim type As String = "BIRTH"

            ' The department id is looked up by the literal "BIRTH" on the destination connection
            ' before any row data is read.
            deptId = GetDepartmentID(conDest, type)
            documentValidator.setDepartmentID(deptId)


            Dim documentNumber As String = GetDataField(odbcDataReader, "DocNumber")
            documentNumber = Cleaner.cleanText(documentNumber, logs, generalLog)
            ' The number is cleaned first, logging any changes against generalLog, then normalised
            ' by FixDocumentNumbers, and that final form is used in every later log.
            documentNumber = FixDocumentNumbers(documentNumber)
            generalLog.DocNumber = documentNumber
            documentValidator.setDocNumber(documentNumber)

            dateString = GetDataField(odbcDataReader, recordDateField)
            timeString = GetDataField(odbcDataReader, recordTimeField)
            ' Date and time come from separate fields joined by one space, so both must together
            ' match DATE_TIME_FORMAT.
            recordingDateTime = ParseDateTime(dateString & " " & timeString, DATE_TIME_FORMAT, "RecordingDateTime", True, Nothing, logs, generalLog)
            documentValidator.setRecordingDateTime(recordingDateTime, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, generalLog)

            dateString = GetDataField(odbcDataReader, documentDateField)
            ' A document date beginning with eight zeros is treated as no date: both the document
            ' date and the birth date are left unset.
            If Not IsNothing(dateString) And Not dateString.StartsWith("00000000") Then
                birthDate = ParseDateTime(dateString, DATE_FORMAT, "BirthDate", True, Nothing, logs, generalLog)
                documentValidator.setDocumentDate(birthDate, True, logs, generalLog)
                ' The same parsed value becomes both the document date and the child's birth date.
                birthOrDeathValidator.setBirthDate(birthDate, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, generalLog)
            End If

            'Notes
            documentValidator.setNotes(GetDataField(odbcDataReader, docNotesField), logs, generalLog)
            ' The row's own note field is added first, then every note from the side table in list
            ' order.
            If docNotes IsNot Nothing AndAlso docNotes.Count > 0 Then
                For Each notes In docNotes
                    documentValidator.setNotes(notes, logs, generalLog)
                Next
            End If

            book = GetDataField(odbcDataReader, docBookField)
            volume = GetDataField(odbcDataReader, docVolField)
            ' A volume or page of "00000" means the field is absent.
            If volume.Equals("00000") Then
                volume = Nothing
            End If
            page = GetDataField(odbcDataReader, docPageField)
            If page.Equals("00000") Then
                page = Nothing
            End If

            ' Book, volume and page are set only when a volume or a page is present. Leading zeros
            ' are trimmed: book "00003", page "00012" become "3" and "12".
            If Not String.IsNullOrEmpty(volume) Or Not String.IsNullOrEmpty(page) Then
                book = book.TrimStart("0"c)
                If volume IsNot Nothing Then volume = volume.TrimStart("0"c)
                If page IsNot Nothing Then page = page.TrimStart("0"c)
                documentValidator.setBook(volume, logs, generalLog)
                documentValidator.setVolume(book, logs, generalLog)
                pageLetter = GetDataField(odbcDataReader, docPageLetterField)
                ' A page letter is appended directly: page "12" with letter "A" becomes "12A".
                If String.IsNullOrEmpty(pageLetter) Then
                    documentValidator.setPage(page, logs, generalLog)
                Else
                    documentValidator.setPage(page & pageLetter, logs, generalLog)
                End If
            End If
            ' NumPages is parsed with 0 as its fallback value before going to setPages.
            documentValidator.setPages(ParseInteger(GetDataField(odbcDataReader, "NumPages"), "NumPages", True, 0, logs, generalLog), True, logs, generalLog)

            'instrument type
            Dim docTypeString As String = GetDataField(odbcDataReader, "DocType")
            ' "Virtual Book" is renamed before the instrument lookup so it resolves to the
            ' birth-specific instrument name.
            If docTypeString.Equals("Virtual Book") Then docTypeString = "VIRTUAL BOOK BIRTH"
            documentValidator.setInstrumentName(conDest, docTypeString, True, logs, generalLog)

            ' The dictionary indexer throws when any of the six address keys is missing, which
            ' sends the record to the outer catch and skips the rest of this birth.
            If Not IsNothing(docAddresses) Then
                documentValidator.setReturnTo(docAddresses(returnToField), True, logs, generalLog)
                documentValidator.setReturnAdd1(docAddresses(returnAdd1Field), True, logs, generalLog)
                documentValidator.setReturnAdd2(docAddresses(returnAdd2Field), True, logs, generalLog)
                documentValidator.setReturnCity(docAddresses(returnCityField), True, logs, generalLog)
                documentValidator.setReturnState(docAddresses(returnStateField), True, logs, generalLog)
                documentValidator.setReturnZip(docAddresses(returnZipField), True, logs, generalLog)
            End If

            ' Validate builds the Document from every value set above; anything it logs goes into
            ' the same logs list.
            document = documentValidator.Validate(logs, generalLog)

            ' Only a successful insert yields a new id, a conversion key and an event log. On
            ' failure docId stays 0, and the birth record below is still stored with that id.
            If InsertDocRecord(conDest, document) > 0 Then
                docId = GetNewRecordID(conDest, "Documents")
                Dim imageID As String = GetDataField(odbcDataReader, docImageLinkField)
                ' The conversion key ties the new Documents id to the source image id under the
                ' "Birth" department, so later steps can map source images to converted documents.
                Dim conversionKey = New ConversionKey() With {.DocID = docId, .DocumentID = imageID, .Department = "Birth", .AttachmentID = String.Empty}
                ConversionKeyProvider.StoreConversionKey(conversionKey)

                Dim docInstrument = documentValidator.ValidateDocInstrument(docId)
                DocumentInstruments.StoreDocumentInstrument(docInstrument)

                InsertEventLogs(conDest, docId, generalLog.DocNumber, 1, 0)


            End If
            ' The first flush stamps every pending log with the new docId, stores them and clears
            ' the list, so later entries start fresh.
            If logs.Any() Then
                For Each log In logs
                    log.DocID = docId
                Next
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

            birthOrDeathValidator.setDocID(docId)
            birthOrDeathValidator.setRecordType("Birth", True, logs, generalLog)

            ' Party handling has its own Try, so a missing or malformed name is logged and the
            ' birth record is still stored.
            If Not IsNothing(docNames) Then
                Try
                    Dim childName As String
                    Dim lastName As String
                    Dim firstName As String = ""
                    Dim middleName As String = ""

                    ' A missing Child key throws here, so the entry is logged under the Parties
                    ' section and the mother and father names are skipped.
                    childName = docNames(birthChildName)

                    ' The first word is the last name, the second the first name, and the rest the
                    ' middle name: "DOE JANE ANN" gives last DOE, first JANE, middle ANN, and
                    ' "DOE" alone leaves first and middle empty.
                    lastName = childName
                    If lastName.Contains(" ") Then
                        firstName = lastName.Substring(lastName.IndexOf(" ") + 1)
                        lastName = lastName.Substring(0, lastName.IndexOf(" "))
                    End If
                    If firstName.Contains(" ") Then
                        middleName = firstName.Substring(firstName.IndexOf(" ") + 1)
                        firstName = firstName.Substring(0, firstName.IndexOf(" "))
                    End If

                    ' A middle part that still holds a space means four or more words; the name is
                    ' kept as split but flagged. Example: "DOE JANE ANN MARIE" leaves middle "ANN
                    ' MARIE".
                    If middleName.Contains(" ") Then
                        Dim log As New ConversionLog With {.DocID = docId, .DocNumber = documentNumber, .OriginalValue = String.Empty,
                                    .NewValue = childName, .Exception = "Child Name with more than 4 parts", .InnerException = String.Empty, .Comment = "Child Name Issue", .ConversionSection = ConversionSections.Birth.ToString(), .Type = EventType.Too_Many_Names.ToString()}
                        logs.Add(log)
                    End If

                    birthOrDeathValidator.setFirstName(firstName, True, logs, generalLog)
                    birthOrDeathValidator.setMiddleName(middleName, True, logs, generalLog)
                    birthOrDeathValidator.setLastName(lastName, True, logs, generalLog)
                    Dim motherName = docNames(birthMotherName)
                    ' Mother and father names are set only when the entry holds a value; the key
                    ' itself must exist or the indexer throws.
                    If motherName IsNot Nothing Then
                        birthOrDeathValidator.setMotherName(motherName, True, logs, generalLog)
                    End If
                    Dim fatherName = docNames(birthFatherName)
                    If fatherName IsNot Nothing Then
                        birthOrDeathValidator.setFatherName(fatherName, True, logs, generalLog)
                    End If

                    ' An entry beyond the three expected names is read as an error message under
                    ' errorMessageField and logged as an invalid entry together with the child's
                    ' name.
                    If docNames.Count > 3 Then
                        Dim name = docNames(errorMessageField)

                        Dim log As New ConversionLog() With {.DocID = docId, .DocNumber = documentNumber, .OriginalValue = String.Empty,
                                    .NewValue = childName, .Exception = name, .InnerException = String.Empty,
                                    .Comment = "Birth Name Issue", .ConversionSection = ConversionSections.Birth.ToString(), .Type = EventType.Invalid_Entry.ToString()}
                        logs.Add(log)
                    End If
                Catch ex As Exception
                    Dim log As New ConversionLog With {.DocID = docId, .DocNumber = generalLog.DocNumber,
                                                        .OriginalValue = String.Empty, .NewValue = String.Empty, .Exception = ex.Message, .InnerException = String.Empty,
                                                        .Comment = "Exception occurred writing party record", .ConversionSection = ConversionSections.Parties.ToString(),
                                                        .Type = EventType.Exception.ToString()}

                    logs.Add(log)
                End Try
                ' This flush does not restamp DocID; entries made in this block already carry
                ' docId.
                If logs.Any() Then
                    ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                    logs.Clear()
                End If
            End If
            ' The birth record is stored whether or not the document insert or name handling
            ' succeeded.
            birthOrDeath = birthOrDeathValidator.Validate()
            ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(birthOrDeath)

            If convertingImages Then
                Dim hasImage = GetDataField(odbcDataReader, imageExistsField)
                ' Images are processed only when the row's image flag begins with "Y". Because
                ' this sits in the outer Try, an image failure is logged as an error creating the
                ' birth record, even though that record is already stored.
                If hasImage.StartsWith("Y") Then
                    ProcessImages(odbcDataReader, conDest, sqlCommand, imageSourcePath, destinationPath, imageCopyMoveType, logs)
                End If

            End If
        Catch ex As Exception
            ' Errors reaching here go through WriteConversionLog with DocID 0 and do not join the
            ' logs list.
            WriteConversionLog(0, generalLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred creating birth record", ConversionSections.Birth.ToString(), EventType.Exception.ToString())
        End Try
        ' The final flush stamps anything left with docId, which is still 0 if the failure came
        ' before the insert.
        If logs.Any() Then
            For Each log In logs
                log.DocID = docId
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Runs the full death conversion. It sets the shared image settings, preloads lookup data,
    ''' then calls ProcessDeath once per death index row until the rows run out or the cancel box is
    ''' checked.
    ''' </summary>
    Public Sub ConvertDeath(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim odbcCommand As New OdbcCommand
        Dim sqlCommand As New SqlCommand

        Dim odbcDataAdapter As New OdbcDataAdapter
        Dim dataTable As New DataTable
        Dim logs As New List(Of ConversionLog)

        odbcCommand.Connection = conSrc
        sqlCommand.Connection = conDest
        ' Appending String.Empty turns a Nothing text value into an empty string. A trailing
        ' backslash is added only to a non-empty path without one, so "C:\src" becomes "C:\src\".
        Dim imagePath As String = frmMain.txtSrcImages.Text & String.Empty
        If Not (String.IsNullOrEmpty(imagePath) OrElse imagePath.EndsWith("\")) Then
            imagePath += "\"
        End If
        imageSourcePath = imagePath & deathSourceImageFolder

        ' Move, CopySkip or CopyOverwrite is chosen from the radio buttons; when neither of the
        ' first two is checked, CopyOverwrite is used.
        If frmMain.radMove.Checked Then
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If

        Dim sql As String = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        sqlCommand.CommandText = sql
        ' If the resource_path option is absent, ExecuteScalar returns Nothing and the destination
        ' becomes just "\Images\".
        destinationPath = sqlCommand.ExecuteScalar() & "\Images\"

        Dim notes As Dictionary(Of String, List(Of String))
        Dim partyNames As Dictionary(Of String, Dictionary(Of String, String))
        ' Notes and party names are loaded once into dictionaries keyed by image id, so each row
        ' needs only a lookup and no extra query.
        notes = loadNotesData(conSrc, deathNotesTable, "Death Notes Data")
        partyNames = loadDeathNamesData(conSrc, logs, deathPartiesTable, "Death Party Names")
        'open odbc reader
        Dim odbcReader As OdbcDataReader
        Dim recordCount As Integer = 0

        sql = "SELECT * FROM " & "[Deaths Index_DOCS.TXT]"
        odbcCommand.CommandText = sql

        odbcDataAdapter.SelectCommand = odbcCommand
        ' The table is filled only to count rows for the progress display; the rows are then read
        ' again through a separate data reader.
        odbcDataAdapter.Fill(dataTable)
        recordCount = dataTable.Rows.Count

        'create status
        Dim status As New Status(recordCount)
        odbcReader = odbcCommand.ExecuteReader()

        ' Cancellation is checked before each row, so the current row finishes and the remaining
        ' rows are skipped.
        While odbcReader.Read()
            'check for cancellation
            If frmMain.CheckBoxCancel.Checked Then
                status.UpdateMessage("Cancelled", True)
                Exit While
            End If

            'increment status count
            status.incrementCount()

            'update status
            status.UpdateStatus("Converting Death Doc# " & FixDocumentNumbers(GetDataField(odbcReader, "DocNumber")), False)

            ' The image link field is the key that joins a death row to its party names and notes.
            Dim imageId As String = GetDataField(odbcReader, docImageLinkField)
            Dim partyDic As New Dictionary(Of String, String)
            Try
                ' The Dictionary indexer throws KeyNotFoundException for an image id with no
                ' names; that is caught and turned into Nothing, which makes ProcessDeath skip all
                ' name handling.
                partyDic = partyNames(imageId)
            Catch ex As Exception
                partyDic = Nothing
            End Try

            Dim noteList As New List(Of String)
            Try
                ' A row with no side-table notes likewise gets Nothing, so only the row's own note
                ' field is used.
                noteList = notes(imageId)
            Catch ex As Exception
                noteList = Nothing
            End Try

            ' Images are always processed for death conversion, subject to each row's image flag.
            ProcessDeath(odbcReader, conSrc, conDest, True, logs, partyDic, noteList)
        End While
        ' The reader is closed whether the loop ended normally or by cancellation.
        odbcReader.Close()
        odbcCommand.Dispose()
        sqlCommand.Dispose()
    End Sub

    ''' <summary>
    ''' Converts one death row. It follows the same steps as ProcessBirth, but adds the AKA name as
    ''' a note and gives image processing its own error handling.
    ''' </summary>
    Public Sub ProcessDeath(ByVal odbcDataReader As OdbcDataReader,
                                ByVal conSrc As OdbcConnection,
                                ByVal conDest As SqlConnection,
                                ByVal convertingImages As Boolean,
                                ByVal logs As List(Of ConversionLog),
                                ByVal docNames As Dictionary(Of String, String),
                                ByVal docNoteList As List(Of String))
        Dim sqlCommand As SqlCommand
        Dim documentValidator As New DocumentsValidator
        Dim birthOrDeathValidator As New BirthAndDeathValidator
        Dim deptId As Integer
        Dim docId As Integer = 0
        Dim generalLog As ConversionLog = New ConversionLog With {.DocNumber = "Unknown",
                                                                  .ConversionSection = ConversionSections.Death.ToString()}

        'sql
        Dim birthOrDeath As ConversionStorage.Domain.BirthAndDeath

        'Document
        Dim document As Document

        Dim book As String
        Dim page As String
        Dim volume As String
        Dim pageLetter As String

        Dim recordingDateTime As DateTime
        Dim documentDate As DateTime
        Dim dateString As String
        Dim timeString As String

        sqlCommand = New SqlCommand
        sqlCommand.Connection = conDest

        deptId = 0

        Try
            Dim type As String = "DEATH"

            ' The department id is looked up by the literal "DEATH".
            deptId = GetDepartmentID(conDest, type)
            documentValidator.setDepartmentID(deptId)

            Dim documentNumber As String = GetDataField(odbcDataReader, "DocNumber")
            documentNumber = Cleaner.cleanText(documentNumber, logs, generalLog)
            documentNumber = FixDocumentNumbers(documentNumber)
            generalLog.DocNumber = documentNumber
            documentValidator.setDocNumber(documentNumber)

            dateString = GetDataField(odbcDataReader, recordDateField)
            timeString = GetDataField(odbcDataReader, recordTimeField)
            recordingDateTime = ParseDateTime(dateString & " " & timeString, DATE_TIME_FORMAT, "RecordingDateTime", True, Nothing, logs, generalLog)
            documentValidator.setRecordingDateTime(recordingDateTime, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, generalLog)


            dateString = GetDataField(odbcDataReader, documentDateField)
            ' A date beginning with eight zeros means no death date: the document date and death
            ' date stay unset.
            If Not IsNothing(dateString) And Not dateString.StartsWith("00000000") Then
                documentDate = ParseDateTime(dateString, DATE_FORMAT, "DeathDate", True, Nothing, logs, generalLog)
                documentValidator.setDocumentDate(documentDate, True, logs, generalLog)
                birthOrDeathValidator.setDeathDate(documentDate, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, generalLog)
            End If
            ' The instrument is set from DocType with no renaming, unlike the birth path.
            documentValidator.setInstrumentName(conDest, GetDataField(odbcDataReader, "DocType"), True, logs, generalLog)
            documentValidator.setNotes(GetDataField(odbcDataReader, docNotesField), logs, generalLog)
            If docNoteList IsNot Nothing AndAlso docNoteList.Count > 0 Then
                For Each notes In docNoteList
                    documentValidator.setNotes(notes, logs, generalLog)
                Next
            End If
            book = GetDataField(odbcDataReader, docBookField)
            volume = GetDataField(odbcDataReader, docVolField)
            If volume.Equals("00000") Then
                volume = Nothing
            End If
            page = GetDataField(odbcDataReader, docPageField)
            If page.Equals("00000") Then
                page = Nothing
            End If

            ' Same rule as for births: book, volume and page are set only when a volume or page is
            ' present, with leading zeros trimmed and any page letter appended.
            If Not String.IsNullOrEmpty(volume) Or Not String.IsNullOrEmpty(page) Then
                book = book.TrimStart("0"c)
                If volume IsNot Nothing Then volume = volume.TrimStart("0"c)
                If page IsNot Nothing Then page = page.TrimStart("0"c)

                documentValidator.setBook(volume, logs, generalLog)
                documentValidator.setVolume(book, logs, generalLog)
                pageLetter = GetDataField(odbcDataReader, docPageLetterField)
                If String.IsNullOrEmpty(pageLetter) Then
                    documentValidator.setPage(page, logs, generalLog)
                Else
                    documentValidator.setPage(page & pageLetter, logs, generalLog)
                End If
            End If
            documentValidator.setPages(ParseInteger(GetDataField(odbcDataReader, "NumPages"), "NumPages", True, 0, logs, generalLog), True, logs, generalLog)


            ' A missing AKA key is swallowed by the empty catch. A non-empty AKA is added as a
            ' note before Validate, so it becomes part of the document's notes.
            If Not IsNothing(docNames) Then
                Try
                    Dim AKAName = docNames(deathDeceasedAkaName)
                    If Not AKAName.Equals("") Then
                        documentValidator.setNotes("AKA: " & AKAName, logs, generalLog)
                    End If
                Catch ex As Exception
                End Try
            End If

            document = documentValidator.Validate(logs, generalLog)

            ' On a failed insert docId stays 0, and that id goes to the death record and to every
            ' later log.
            If InsertDocRecord(conDest, document) > 0 Then
                docId = GetNewRecordID(conDest, "Documents")
                Dim imageID As String = GetDataField(odbcDataReader, docImageLinkField)
                ' This links the new document id to the source image id under the "Death"
                ' department.
                Dim conversionKey = New ConversionKey() With {.DocID = docId, .DocumentID = imageID, .Department = "Death", .AttachmentID = String.Empty}
                ConversionKeyProvider.StoreConversionKey(conversionKey)

                Dim docInstrument = documentValidator.ValidateDocInstrument(docId)
                DocumentInstruments.StoreDocumentInstrument(docInstrument)

                'add document to log before inserting
                InsertEventLogs(conDest, docId, generalLog.DocNumber, 1, 0)
            End If
            If logs.Any() Then
                For Each log In logs
                    log.DocID = docId
                Next
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If
            birthOrDeathValidator.setDocID(docId)
            birthOrDeathValidator.setRecordType("Death", True, logs, generalLog)
            If Not IsNothing(docNames) Then

                ' The deceased lookup is not inside its own Try, so a missing Deceased key goes to
                ' the outer catch, and neither the death record nor the images are processed for
                ' that row.
                Dim deceasedName = docNames(deathDeceasedName)
                Dim lastName As String = deceasedName
                Dim firstName As String = ""
                Dim middleName As String = ""

                ' Same split as for births: first word is the last name, second the first name,
                ' the rest the middle name.
                If lastName.Contains(" ") Then
                    firstName = lastName.Substring(lastName.IndexOf(" ") + 1)
                    lastName = lastName.Substring(0, lastName.IndexOf(" "))
                End If
                If firstName.Contains(" ") Then
                    middleName = firstName.Substring(firstName.IndexOf(" ") + 1)
                    firstName = firstName.Substring(0, firstName.IndexOf(" "))
                End If

                ' Example: "SMITH JOHN PAUL JR" gives middle "PAUL JR", which holds a space, so
                ' the name is flagged as having too many parts.
                If middleName.Contains(" ") Then
                    Dim log As New ConversionLog With {.DocID = docId, .DocNumber = documentNumber, .OriginalValue = String.Empty,
                                .NewValue = deceasedName, .Exception = "Deceased Name with more than 4 parts", .InnerException = String.Empty, .Comment = "Deceased Name Issue", .ConversionSection = ConversionSections.Death.ToString(), .Type = EventType.Too_Many_Names.ToString()}
                    logs.Add(log)
                End If

                birthOrDeathValidator.setLastName(lastName, True, logs, generalLog)
                birthOrDeathValidator.setFirstName(firstName, True, logs, generalLog)
                birthOrDeathValidator.setMiddleName(middleName, True, logs, generalLog)

                ' Deceased and DeceasedAka are the two normal entries, so a third entry holds an
                ' error message, which is logged as an invalid entry.
                If docNames.Count > 2 Then
                    Dim name = docNames(errorMessageField)
                    Dim log As New ConversionLog With {.DocID = docId,
                        .DocNumber = documentNumber,
                        .OriginalValue = String.Empty,
                        .NewValue = deceasedName, .Exception = name,
                        .InnerException = String.Empty,
                        .Comment = "Deceased Name Issue",
                        .ConversionSection = ConversionSections.Death.ToString(), .Type = EventType.Invalid_Entry.ToString()}
                    logs.Add(log)

                End If


            End If
            birthOrDeath = birthOrDeathValidator.Validate
            ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(birthOrDeath)

            ' Image failures are caught here and logged against this document, so they do not
            ' reach the outer catch.
            Try

                If convertingImages Then
                    Dim hasImage = GetDataField(odbcDataReader, imageExistsField)
                    If hasImage.StartsWith("Y") Then
                        ProcessImages(odbcDataReader, conDest, sqlCommand, imageSourcePath, destinationPath, imageCopyMoveType, logs)
                    End If

                End If
            Catch ex As Exception
                Dim log As New ConversionLog With {.DocID = docId, .DocNumber = documentNumber, .OriginalValue = String.Empty,
                        .NewValue = String.Empty, .Exception = ex.Message, .InnerException = String.Empty,
                        .Comment = "Exception processing document images", .ConversionSection = ConversionSections.Death.ToString(),
                        .Type = EventType.Exception.ToString()}
                logs.Add(log)
            End Try

        Catch ex As Exception
            ' A failure anywhere before this point is written with DocID 0 through
            ' WriteConversionLog, outside the logs list.
            WriteConversionLog(0, generalLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred creating death record", ConversionSections.Death.ToString(), EventType.Exception.ToString())
        End Try
        ' Stamps remaining logs with docId and stores them, leaving the shared list empty for the
        ' next row.
        If logs.Any() Then
            For Each log In logs
                log.DocID = docId
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

#End Region

End Module
