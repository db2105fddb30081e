' Converts commissioners' minutes and military discharge records from an ODBC source into the
' destination SQL database, one source row per call. For each row, a DocumentsValidator gathers
' the cleaned fields and builds the document. Once the document is inserted, the code stores a
' conversion key, the document instrument, party names, conversion logs and, optionally, images.
' ConvertMilitary reads every military row and builds name, note and address lookups keyed by
' image link, then hands each row to ProcessMilitary. ConvertMilitary also sets the module-level
' imageSourcePath, destinationPath and imageCopyMoveType, which the ProcessImages calls in both
' processing methods read. The shared logs list is flushed and cleared several times per record,
' so it holds only the current record's entries.
Imports System.IO
Imports ConversionStorage
Imports ConversionStorage.Domain

Partial Module modMain


    ''' <summary>
    ''' Converts one commissioners' minutes row from the reader into a Document with parties and
    ''' optional images. docNamesList entries become grantor parties and legalNoteList entries
    ''' become grantee parties. A failure outside the image step is written through
    ''' WriteConversionLog with DocID 0 rather than added to logs.
    ''' </summary>
    Public Sub ProcessCommissionersMinutes(ByVal odbcDataReader As System.Data.Odbc.OdbcDataReader, ByVal conSrc As System.Data.Odbc.OdbcConnection, ByVal conDest As System.Data.SqlClient.SqlConnection, ByVal convertingImages As Boolean, ByVal logs As List(Of ConversionLog), ByVal docNamesList As List(Of String), ByVal legalNoteList As List(Of String))

        Dim Validator As New DocumentsValidator 'object used to validate data before inserting
        Dim departmentID As Integer
        Dim documentID As Integer = 0
        UiServiceHelper.Render()
        Dim logTemplate As New ConversionLog
        logTemplate.DocNumber = "Unknown"
        logTemplate.ConversionSection = GlobalMethods.ConversionSections.ComissionersMinutes.ToString()
        Dim sqlComm As New SqlClient.SqlCommand
        sqlComm.Connection = conDest
        Dim department As String
        departmentID = 0

        Try
            department = "COMMISSIONER MM"

            ' The department is resolved by name in the destination database before any field is
            ' read, so a lookup failure ends the record in the outer handler.
            departmentID = GlobalMethods.GetDepartmentID(conDest, department)
            Validator.setDepartmentID(departmentID)


            ' The record number is cleaned and fixed before it is stored in logTemplate, so every
            ' later log entry for this row carries the final number instead of "Unknown".
            Dim docNumber As String = GlobalMethods.GetDataField(odbcDataReader, "DocNumber")
            docNumber = Cleaner.cleanText(docNumber, logs, logTemplate)
            docNumber = GlobalMethods.FixDocumentNumbers(docNumber)  'change LL to .5
            logTemplate.DocNumber = docNumber
            Validator.setDocNumber(docNumber)

            Dim dateRecordString As String = GlobalMethods.GetDataField(odbcDataReader, recordDateField)
            Dim timeRecordString As String = GlobalMethods.GetDataField(odbcDataReader, recordTimeField)
            ' Date and time fields are joined with a space and parsed together against
            ' DATE_TIME_FORMAT.
            Dim recordingTime As DateTime = GlobalMethods.ParseDateTime(dateRecordString & " " & timeRecordString, DATE_TIME_FORMAT, "RecordingDateTime", True, Nothing, logs, logTemplate)
            Validator.setRecordingDateTime(recordingTime, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, logTemplate)

            Validator.setInstrumentName(conDest, "COMMISSONER COURT MINUTES", True, logs, logTemplate)


            Validator.setNotes(GlobalMethods.GetDataField(odbcDataReader, docNotesField), logs, logTemplate)

            Dim book As String = GlobalMethods.GetDataField(odbcDataReader, docBookField)
            Dim volume As String = GlobalMethods.GetDataField(odbcDataReader, docVolField)
            ' A value of "00000" is treated as having no value. Book, volume and page are set only
            ' when the volume or the page still has a value after this check.
            If volume.Equals("00000") Then
                volume = Nothing
            End If
            Dim page As String = GlobalMethods.GetDataField(odbcDataReader, docPageField)
            If page.Equals("00000") Then
                page = Nothing
            End If
            If Not String.IsNullOrEmpty(volume) Or Not String.IsNullOrEmpty(page) Then
                ' TrimStart removes leading zeros. For book "00003", volume "00012" and page
                ' "00045", the result is book "3", volume "12" and page "45".
                book = book.TrimStart("0")
                If Not String.IsNullOrEmpty(volume) Then
                    volume = volume.TrimStart("0")
                Else
                    volume = ""
                End If
                ' If the page was "00000" it is still Nothing here, and the guard skips the trim.
                If page IsNot Nothing Then page = page.TrimStart("0")

                ' The source volume value is passed to setBook and the source book value to
                ' setVolume.
                Validator.setBook(volume, logs, logTemplate)
                Validator.setVolume(book, logs, logTemplate)
                ' A page letter is appended to the page, so "45" with "A" gives "45A". If the page
                ' is Nothing, VB concatenation yields just the letter.
                Dim pageLetter As String = GlobalMethods.GetDataField(odbcDataReader, docPageLetterField)
                If String.IsNullOrEmpty(pageLetter) Then
                    Validator.setPage(page, logs, logTemplate)
                Else
                    Validator.setPage(page & pageLetter, logs, logTemplate)
                End If
            End If

            ' A NumPages value that does not parse falls back to 0.
            Validator.setPages(GlobalMethods.ParseInteger(GlobalMethods.GetDataField(odbcDataReader, "NumPages"), "NumPages", True, 0, logs, logTemplate), True, logs, logTemplate)

            Dim newDocument As Document = Validator.Validate(logs, logTemplate)
            ' A positive return means the insert succeeded. The ID used afterwards comes from
            ' GetNewRecordID, not from this return value.
            Dim newDocID As Integer = InsertDocRecord(conDest, newDocument)
            If newDocID > 0 Then
                ' documentID stays 0 when the insert fails. The party calls below then add
                ' nothing, because processCommMinutesName requires an ID above 0.
                documentID = GlobalMethods.GetNewRecordID(conDest, "Documents")
                Dim imageLink As String = GlobalMethods.GetDataField(odbcDataReader, docImageLinkField)

                ' The key ties the new document ID to the source image link under the "Comm
                ' Minutes" department.
                Dim key As New ConversionKey()
                key.DocID = documentID
                key.DocumentID = imageLink
                key.Department = "Comm Minutes"
                key.AttachmentID = String.Empty
                DataController.ConversionKeyProvider.StoreConversionKey(key)

                ' The instrument is built only after the document ID exists, because
                ' ValidateDocInstrument takes that ID.
                Dim docInstrument As DocumentInstrument = Validator.ValidateDocInstrument(documentID)
                DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)

                'Write to event log that record was imported
                GlobalMethods.InsertEventLogs(conDest, documentID, logTemplate.DocNumber, 1, 0)
            End If

            'write logs to logging file
            If logs.Any Then
                ' Log entries collected while validating the document are stamped with the new ID,
                ' or 0 if the insert failed, before they are stored and cleared.
                For Each log As ConversionLog In logs
                    log.DocID = documentID
                Next
                DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

            'process names
            processCommMinutesName(conDest, documentID, GlobalMethods.GetDataField(odbcDataReader, "DocType"), GrantorPartyType, logTemplate, logs)

            If Not IsNothing(docNamesList) Then
                For Each docName In docNamesList
                    processCommMinutesName(conDest, documentID, docName, GrantorPartyType, logTemplate, logs)
                Next
            End If
            If Not IsNothing(legalNoteList) Then
                For Each legalNote In legalNoteList
                    processCommMinutesName(conDest, documentID, legalNote, GranteePartyType, logTemplate, logs)
                Next
            End If


            'process images

            Try
                ' Images are copied only when the caller asks for them and the source image flag
                ' starts with "Y".
                If convertingImages Then
                    Dim imageExists As String = GlobalMethods.GetDataField(odbcDataReader, imageExistsField)
                    If imageExists.StartsWith("Y") Then
                        ProcessImages(odbcDataReader, conDest, sqlComm, imageSourcePath, destinationPath, imageCopyMoveType, logs)
                    End If
                End If
            Catch ex As Exception
                ' Image errors are caught separately, so a failed copy leaves the stored document
                ' and parties in place. The entry is stored by the final flush below.
                logTemplate = New ConversionLog
                logTemplate.DocID = documentID
                logTemplate.DocNumber = docNumber
                logTemplate.OriginalValue = String.Empty
                logTemplate.NewValue = String.Empty
                logTemplate.Exception = ex.Message
                logTemplate.InnerException = String.Empty
                logTemplate.Comment = "Exception processing document images"
                logTemplate.ConversionSection = GlobalMethods.ConversionSections.ComissionersMinutes.ToString()
                logTemplate.Type = GlobalMethods.EventType.Exception.ToString()
                logs.Add(logTemplate)
            End Try


        Catch ex As Exception
            ' The outer handler writes directly with DocID 0 and the record number known so far,
            ' which is "Unknown" if the failure came before the number was read.
            GlobalMethods.WriteConversionLog(0,
                                             logTemplate.DocNumber,
                                             String.Empty,
                                             String.Empty,
                                             ex.Message,
                                             If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                                             "Exception occurred creating commissioners minutes record",
                                             GlobalMethods.ConversionSections.ComissionersMinutes.ToString(),
                                             GlobalMethods.EventType.Exception.ToString())

        End Try

        ' This final flush stores entries added after the earlier flush, such as party or image
        ' logs, stamped with the current documentID.
        If logs.Any Then
            For Each log As ConversionLog In logs
                log.DocID = documentID
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If


    End Sub

    ''' <summary>
    ''' Adds one party of the given type to document iDocId; a Nothing name or an iDocId of 0 adds
    ''' nothing. The sort order is one past the value GetPartySort returns, so each new party is
    ''' placed after the others of its type. Nothing is stored when the validator returns Nothing.
    ''' </summary>
    Public Sub processCommMinutesName(conDest As SqlClient.SqlConnection, iDocId As Integer, name As String, partyType As String, logTemplate As Domain.ConversionLog, logs As List(Of ConversionLog))

        If Not name Is Nothing AndAlso iDocId > 0 Then
            Dim PartyValidator As New PartiesValidator()
            PartyValidator.setPartyName(name, True, logs, logTemplate)
            Dim partySortNumber As Integer = GlobalMethods.GetPartySort(conDest, iDocId, partyType)
            PartyValidator.setSortOrder(partySortNumber + 1)
            PartyValidator.setPartyType(partyType)
            PartyValidator.setDocID(iDocId)

            Dim party As New Domain.Party
            party = PartyValidator.Validate()

            If Not party Is Nothing Then
                DataController.Parties.StoreParty(party)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Converts every row of the military discharge source table. Addresses, notes and party names
    ''' are loaded into dictionaries once before the loop, and each row looks them up by its image
    ''' link.
    ''' </summary>
    Public Sub ConvertMilitary(ByVal conSrc As System.Data.Odbc.OdbcConnection, ByVal conDest As System.Data.SqlClient.SqlConnection)
        Dim sqlcmd As New System.Data.Odbc.OdbcCommand
        Dim destcmd As New SqlClient.SqlCommand
        Dim dr As System.Data.Odbc.OdbcDataReader
        Dim da As New System.Data.Odbc.OdbcDataAdapter
        Dim dt As New DataTable
        Dim logs As New List(Of ConversionLog)

        sqlcmd.Connection = conSrc

        destcmd.Connection = conDest

        Dim imagePath As String = frmMain.txtSrcImages.Text & String.Empty
        ' A backslash is added only when the path is non-empty and lacks one, so "C:\Img"
        ' becomes "C:\Img\Military Discharges" and an empty path gives the relative folder
        ' "Military Discharges".
        If Not (String.IsNullOrEmpty(imagePath) OrElse imagePath.EndsWith("\")) Then
            imagePath += "\"
        End If

        ' imageSourcePath, imageCopyMoveType and destinationPath are module-level values read
        ' later by ProcessImages inside ProcessMilitary.
        imageSourcePath = imagePath + militarySourceImageFolder
        ' The copy mode follows the form's radio buttons. It is Move or CopySkip when those are
        ' checked, and CopyOverwrite otherwise.
        If frmMain.radMove.Checked Then
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If

        Dim query As String = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        destcmd.CommandText = query
        ' The image destination is the resource_path option from the destination Options table
        ' with "\Images\" appended.
        destinationPath = destcmd.ExecuteScalar() & "\Images\"

        Dim mailMap As Dictionary(Of String, Dictionary(Of String, String)) = loadAddressData(conSrc, militaryMailBackTable, "Military Addresses")
        Dim notesMap As Dictionary(Of String, List(Of String)) = loadNotesData(conSrc, militaryLegalTable, "Military Notes Data")
        Dim nameMap As Dictionary(Of String, Dictionary(Of String, String)) = loadMilitaryNamesData(conSrc, logs, militaryPartiesTable, "Military Party Names")
        Dim rowCount As Integer = 0
        query = "SELECT * FROM [Military Discharges_DOCS.TXT]"
        sqlcmd.CommandText = query
        da.SelectCommand = sqlcmd
        ' The table is filled only so the row count can size the status display. The rows
        ' themselves are read again through the reader below.
        da.Fill(dt)
        rowCount = dt.Rows.Count

        Dim status As New Status(rowCount)
        dr = sqlcmd.ExecuteReader()

        While dr.Read()
            ' The cancel box is checked before each row, so a cancel stops before the next record
            ' and leaves earlier records converted.
            If frmMain.CheckBoxCancel.Checked Then
                status.UpdateMessage("Cancelled", True)
                Exit While
            End If
            status.incrementCount()

            status.UpdateStatus("Converting Military Doc# " & GlobalMethods.FixDocumentNumbers(GlobalMethods.GetDataField(dr, "DocNumber")), False)
            Dim imageLink As String = GlobalMethods.GetDataField(dr, docImageLinkField)
            Dim nameMapData As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Try
                ' The dictionary indexer throws when the image link is absent. The handler turns
                ' that into Nothing, which makes ProcessMilitary skip names for this row; the same
                ' pattern applies to addresses and notes below.
                nameMapData = nameMap(imageLink)
            Catch ex As Exception
                nameMapData = Nothing
            End Try

            Dim mailMapData As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Try
                mailMapData = mailMap(imageLink)
            Catch ex As Exception
                mailMapData = Nothing
            End Try


            Dim noteMapData As New List(Of String)
            Try
                noteMapData = notesMap(imageLink)
            Catch ex As Exception
                noteMapData = Nothing
            End Try

            ' Images are always requested for military rows; ProcessMilitary still checks each
            ' row's image flag.
            ProcessMilitary(dr, conSrc, conDest, True, logs, nameMapData, noteMapData, mailMapData)
        End While

        dr.Close()
        sqlcmd.Dispose()
        destcmd.Dispose()
    End Sub

    ''' <summary>
    ''' Converts one military discharge row. Unlike the minutes path, it also sets a discharge date,
    ''' a return address from docAddressMap, and grantor and grantee parties from docNames and
    ''' docNoteList.
    ''' </summary>
    Public Sub ProcessMilitary(ByVal odbcDataReader As System.Data.Odbc.OdbcDataReader, ByVal conSrc As System.Data.Odbc.OdbcConnection, ByVal conDest As System.Data.SqlClient.SqlConnection, ByVal convertingImages As Boolean, ByVal logs As List(Of ConversionLog), ByVal docNames As Dictionary(Of String, String), ByVal docNoteList As List(Of String), ByVal docAddressMap As Dictionary(Of String, String))


        Dim Validator As New DocumentsValidator 'object used to validate data before inserting
        Dim departmentID As Integer
        Dim documentID As Integer = 0
        UiServiceHelper.Render()
        Dim logTemplate As New ConversionLog
        logTemplate.DocNumber = "Unknown"
        logTemplate.ConversionSection = GlobalMethods.ConversionSections.Military.ToString()
        Dim sqlComm As New SqlClient.SqlCommand
        sqlComm.Connection = conDest
        Dim department As String
        departmentID = 0

        Try
            department = "Military Discharge"

            departmentID = GlobalMethods.GetDepartmentID(conDest, department)
            Validator.setDepartmentID(departmentID)


            Dim docNumber As String = GlobalMethods.GetDataField(odbcDataReader, "DocNumber")
            docNumber = Cleaner.cleanText(docNumber, logs, logTemplate)
            docNumber = GlobalMethods.FixDocumentNumbers(docNumber)  'change LL to .5
            logTemplate.DocNumber = docNumber
            Validator.setDocNumber(docNumber)

            Dim dateRecordString As String = GlobalMethods.GetDataField(odbcDataReader, recordDateField)
            Dim timeRecordString As String = GlobalMethods.GetDataField(odbcDataReader, recordTimeField)
            Dim recordingTime As DateTime = GlobalMethods.ParseDateTime(dateRecordString & " " & timeRecordString, DATE_TIME_FORMAT, "RecordingDateTime", True, Nothing, logs, logTemplate)
            Validator.setRecordingDateTime(recordingTime, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, logTemplate)

            Dim dateDocumentString As String = GlobalMethods.GetDataField(odbcDataReader, documentDateField)
            ' A document date beginning with eight zeros counts as no date. Otherwise the value is
            ' parsed with DATE_FORMAT, without a time part.
            If Not IsNothing(dateDocumentString) And Not dateDocumentString.StartsWith("00000000") Then
                Dim dischargeDate As DateTime = GlobalMethods.ParseDateTime(dateDocumentString, DATE_FORMAT, "DischargeDate", True, Nothing, logs, logTemplate)
                Validator.setDocumentDate(dischargeDate, True, logs, logTemplate)
            End If

            Validator.setInstrumentName(conDest, "MILITARY DISCHARGE", True, logs, logTemplate)

            If Not IsNothing(docAddressMap) Then
                ' Each address value is read by field-name key. A missing key throws into the
                ' outer handler and ends the record before the document is inserted.
                Validator.setReturnTo(docAddressMap(returnToField), True, logs, logTemplate)
                Validator.setReturnAdd1(docAddressMap(returnAdd1Field), True, logs, logTemplate)
                Validator.setReturnAdd2(docAddressMap(returnAdd2Field), True, logs, logTemplate)
                Validator.setReturnCity(docAddressMap(returnCityField), True, logs, logTemplate)
                Validator.setReturnState(docAddressMap(returnStateField), True, logs, logTemplate)
                Validator.setReturnZip(docAddressMap(returnZipField), True, logs, logTemplate)
            End If

            Validator.setNotes(GlobalMethods.GetDataField(odbcDataReader, docNotesField), logs, logTemplate)

            Dim book As String = GlobalMethods.GetDataField(odbcDataReader, docBookField)
            Dim volume As String = GlobalMethods.GetDataField(odbcDataReader, docVolField)
            If volume.Equals("00000") Then
                volume = Nothing
            End If
            Dim page As String = GlobalMethods.GetDataField(odbcDataReader, docPageField)
            If page.Equals("00000") Then
                page = Nothing
            End If
            ' The same zero handling as the minutes path applies here. A volume of "00000" and a
            ' page of "00000" leave book, volume and page unset.
            If Not String.IsNullOrEmpty(volume) Or Not String.IsNullOrEmpty(page) Then
                book = book.TrimStart("0")
                If Not String.IsNullOrEmpty(volume) Then
                    volume = volume.TrimStart("0")
                Else
                    volume = ""
                End If
                If page IsNot Nothing Then page = page.TrimStart("0")

                Validator.setBook(volume, logs, logTemplate)
                Validator.setVolume(book, logs, logTemplate)
                Dim pageLetter As String = GlobalMethods.GetDataField(odbcDataReader, docPageLetterField)
                If String.IsNullOrEmpty(pageLetter) Then
                    Validator.setPage(page, logs, logTemplate)
                Else
                    Validator.setPage(page & pageLetter, logs, logTemplate)
                End If
            End If

            Validator.setPages(GlobalMethods.ParseInteger(GlobalMethods.GetDataField(odbcDataReader, "NumPages"), "NumPages", True, 0, logs, logTemplate), True, logs, logTemplate)

            Dim newDocument As Document = Validator.Validate(logs, logTemplate)
            Dim newDocID As Integer = InsertDocRecord(conDest, newDocument)
            If newDocID > 0 Then
                ' documentID stays 0 unless the insert succeeded, and every party step below
                ' checks for an ID above 0.
                documentID = GlobalMethods.GetNewRecordID(conDest, "Documents")
                Dim imageLink As String = GlobalMethods.GetDataField(odbcDataReader, docImageLinkField)

                Dim key As New ConversionKey()
                key.DocID = documentID
                key.DocumentID = imageLink
                key.Department = "Military"
                key.AttachmentID = String.Empty
                DataController.ConversionKeyProvider.StoreConversionKey(key)

                Dim docInstrument As DocumentInstrument = Validator.ValidateDocInstrument(documentID)
                DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)

                'Write to event log that record was imported
                GlobalMethods.InsertEventLogs(conDest, documentID, logTemplate.DocNumber, 1, 0)
            End If

            'write logs to logging file
            If logs.Any Then
                For Each log As ConversionLog In logs
                    log.DocID = documentID
                Next
                DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

            'GRANTOR
            'process granular name
            If Not IsNothing(docNames) Then
                Try
                    ' The "Name" entry becomes the grantor and the branch-name entry becomes a
                    ' grantee. A missing key throws into the party handler below, which also skips
                    ' the note parties.
                    Dim name As String = docNames("Name")
                    Dim branchName As String = docNames(militaryBranchName)
                    Dim partyType As String = ""

                    'GRANTOR NAME
                    If documentID > 0 Then
                        If Not String.IsNullOrEmpty(name) Then
                            Dim PartyValidator As New PartiesValidator()

                            partyType = GrantorPartyType
                            PartyValidator.setPartyName(name, True, logs, logTemplate)
                            ' The sort number is read again before each party, so each one gets
                            ' one past the value GetPartySort returns at that moment.
                            Dim partySortNumber As Integer = GlobalMethods.GetPartySort(conDest, documentID, partyType)
                            PartyValidator.setSortOrder(partySortNumber + 1)
                            PartyValidator.setPartyType(partyType)
                            PartyValidator.setDocID(documentID)

                            Dim party As New Domain.Party
                            party = PartyValidator.Validate()

                            If Not party Is Nothing Then
                                DataController.Parties.StoreParty(party)
                            End If

                        End If
                        If Not String.IsNullOrEmpty(branchName) Then
                            Dim PartyValidator As New PartiesValidator()

                            partyType = GranteePartyType
                            PartyValidator.setPartyName(branchName, True, logs, logTemplate)
                            Dim partySortNumber As Integer = GlobalMethods.GetPartySort(conDest, documentID, partyType)
                            PartyValidator.setSortOrder(partySortNumber + 1)
                            PartyValidator.setPartyType(partyType)
                            PartyValidator.setDocID(documentID)

                            Dim party As New Domain.Party
                            party = PartyValidator.Validate()

                            If Not party Is Nothing Then
                                DataController.Parties.StoreParty(party)
                            End If

                        End If
                    End If

                    ' Each note line is added as a grantee party after the branch name, using the
                    ' same sort-number step.
                    If documentID > 0 AndAlso docNoteList IsNot Nothing AndAlso docNoteList.Count > 0 Then
                        For Each note In docNoteList

                            'NOTES NAME AS A GRANTEE
                            Dim PartyValidator As New PartiesValidator()

                            partyType = GranteePartyType
                            PartyValidator.setPartyName(note, True, logs, logTemplate)
                            Dim partySortNumber As Integer = GlobalMethods.GetPartySort(conDest, documentID, partyType)
                            PartyValidator.setSortOrder(partySortNumber + 1)
                            PartyValidator.setPartyType(partyType)
                            PartyValidator.setDocID(documentID)

                            Dim party As New Domain.Party
                            party = PartyValidator.Validate()

                            If Not party Is Nothing Then
                                DataController.Parties.StoreParty(party)
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' A party failure is logged and processing continues to the image step. The
                    ' entry carries documentID itself.
                    Dim partyLog As New ConversionLog
                    partyLog.DocID = documentID
                    partyLog.DocNumber = logTemplate.DocNumber
                    partyLog.OriginalValue = String.Empty
                    partyLog.NewValue = String.Empty
                    partyLog.Exception = ex.Message
                    partyLog.InnerException = String.Empty
                    partyLog.Comment = "Exception occurred writing party record"
                    partyLog.ConversionSection = GlobalMethods.ConversionSections.Military.ToString()
                    partyLog.Type = GlobalMethods.EventType.Exception.ToString()
                    logs.Add(partyLog)
                End Try

                ' Unlike the earlier flush, DocID is not reassigned here, so entries keep whatever
                ' DocID they already have.
                If logs.Any Then
                    DataController.ConversionLogProvider.StoreConversionLogs(logs)
                    logs.Clear()
                End If
            End If

            'process images

            Try
                ' Images are copied only when requested and the source image flag starts with "Y".
                ' Errors here are logged without undoing the stored document or parties.
                If convertingImages Then
                    Dim imageExists As String = GlobalMethods.GetDataField(odbcDataReader, imageExistsField)
                    If imageExists.StartsWith("Y") Then
                        ProcessImages(odbcDataReader, conDest, sqlComm, imageSourcePath, destinationPath, imageCopyMoveType, logs)
                    End If
                End If
            Catch ex As Exception
                Dim imageLog As New ConversionLog
                imageLog.DocID = documentID
                imageLog.DocNumber = docNumber
                imageLog.OriginalValue = String.Empty
                imageLog.NewValue = String.Empty
                imageLog.Exception = ex.Message
                imageLog.InnerException = String.Empty
                imageLog.Comment = "Exception processing document images"
                imageLog.ConversionSection = GlobalMethods.ConversionSections.Military.ToString()
                imageLog.Type = GlobalMethods.EventType.Exception.ToString()
                logs.Add(imageLog)
            End Try


        Catch ex As Exception
            ' Failures outside the party and image steps are written directly with DocID 0 and the
            ' record number known so far.
            GlobalMethods.WriteConversionLog(0,
                                             logTemplate.DocNumber,
                                             String.Empty,
                                             String.Empty,
                                             ex.Message,
                                             If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                                             "Exception occurred creating military record",
                                             GlobalMethods.ConversionSections.Military.ToString(),
                                             GlobalMethods.EventType.Exception.ToString())

        End Try

        ' This stores any entries left from the image step or from a failure, stamped with the
        ' current documentID, so the shared list is empty for the next row.
        If logs.Any Then
            For Each log As ConversionLog In logs
                log.DocID = documentID
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If


    End Sub

End Module
