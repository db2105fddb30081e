' Converts marriage license records from an ODBC source into the destination SQL database.
' ConvertMarriageLicenses first sets module-level fields: the image source path, the destination
' path and the copy/move mode. It then preloads addresses, names and notes, each keyed by a
' document's image link. Next it streams the main document table and passes each row, with its
' looked-up data, to ProcessMarriageLicense. That method builds document and license records
' through validators, stores them, writes the parties through processBridePartyTwoData and its
' groom counterpart, copies images when flagged, and flushes the shared log list.
' loadTrusteeSaleNamesData uses the same reading pattern to group party rows into grantor and
' grantee lists per image link.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports ConversionStorage.DataController.MarriageLicense
Partial Module modMain


    ''' <summary>
    ''' Builds a lookup from image link to a two-entry dictionary of grantor and grantee lists. Each
    ''' list item is a party name joined with its mailback address. Rows are grouped by watching for
    ''' a change of image link, so the rows for one document must arrive consecutively. If a link
    ''' reappears later, Dictionary.Add throws on the duplicate key.
    ''' </summary>
    Public Function loadTrusteeSaleNamesData(conSrc As OdbcConnection, logs As List(Of ConversionLog), nameTable As String, dataType As String) As Dictionary(Of String, Dictionary(Of String, List(Of String)))
        Dim namesLookup As New Dictionary(Of String, Dictionary(Of String, List(Of String)))
        Dim commandSrc = New OdbcCommand
        commandSrc.Connection = conSrc


        Dim dataAdapter As New OdbcDataAdapter
        Dim srcdataTable As New DataTable
        ' The whole table is filled into a DataTable only to learn its row count for the progress
        ' display; the reader below reads the rows again.
        Dim query = "SELECT * FROM " & nameTable
        commandSrc.CommandText = query
        dataAdapter.SelectCommand = commandSrc
        dataAdapter.Fill(srcdataTable)
        Dim status As New Status(srcdataTable.Rows.Count)
        Dim odbcDataReader = commandSrc.ExecuteReader()

        'Variables to hold field data FROM sql
        Dim docImageLink As String
        ' Starts empty so the first row never triggers a flush; the empty string marks that no
        ' previous document exists yet.
        Dim beforeImageLink As String = ""
        Dim partyType As String
        Dim party As String
        Dim returnAdd1 As String
        Dim returnAdd2 As String
        Dim returnCity As String
        Dim returnState As String
        Dim returnZip As String
        Dim partyFields As String

        Dim grantorList As New List(Of String)
        Dim granteeList As New List(Of String)
        Dim partyLists As New Dictionary(Of String, List(Of String))
        ' The cancel checkbox is checked on each row; when it ends the loop, the group collected
        ' so far is still added after the loop.
        While odbcDataReader.Read And Not frmMain.CheckBoxCancel.Checked
            status.incrementCount()
            status.UpdateStatus("Loading " + dataType, False)
            'get field data for current row
            partyType = GetDataField(odbcDataReader, sPartyTypeField)
            party = GetDataField(odbcDataReader, "Name")
            returnAdd1 = GetDataField(odbcDataReader, returnAdd1Field)
            returnAdd2 = GetDataField(odbcDataReader, returnAdd2Field)
            returnCity = GetDataField(odbcDataReader, returnCityField)
            returnState = GetDataField(odbcDataReader, returnStateField)
            ' The six fields read here are joined with pipes, so a party with no second address
            ' line yields "SMITH ANN|1 MAIN ST||AUSTIN|TX|78701".
            returnZip = GetDataField(odbcDataReader, returnZipField)

            'add mailback to a string for easy adding dictionary list
            partyFields = party & "|" & returnAdd1 & "|" & returnAdd2 & "|" & returnCity & "|" & returnState & "|" & returnZip
            docImageLink = GetDataField(odbcDataReader, docImageLinkField)
            ' A new link after at least one row means the previous document's parties are
            ' complete, so they are stored under the previous link and fresh lists are started.
            ' Example: links A, A, B store A's two parties when B is reached, and B is stored
            ' after the loop.
            If Not (docImageLink.Equals(beforeImageLink)) And Not (beforeImageLink.Equals("")) Then
                partyLists = New Dictionary(Of String, List(Of String))
                partyLists.Add(sGrantorNameField, grantorList)
                partyLists.Add(sGranteeNameField, granteeList)
                namesLookup.Add(beforeImageLink, partyLists)
                grantorList = New List(Of String)
                granteeList = New List(Of String)
            End If


            ' Party type "D" goes to the grantor list; any other value, including an empty one,
            ' goes to the grantee list.
            If partyType = "D" Then
                grantorList.Add(partyFields)
            Else
                granteeList.Add(partyFields)
            End If

            beforeImageLink = docImageLink
        End While
        ' Stores the final group. With an empty table this still adds one entry under the empty
        ' link, holding two empty lists.
        partyLists = New Dictionary(Of String, List(Of String))
        partyLists.Add(sGrantorNameField, grantorList)
        partyLists.Add(sGranteeNameField, granteeList)
        namesLookup.Add(beforeImageLink, partyLists)
        odbcDataReader.Close()
        commandSrc.Dispose()
        Return namesLookup
    End Function

    ''' <summary>
    ''' Drives the whole marriage conversion. ProcessMarriageLicense reads the module-level image
    ''' source path, destination path and copy mode, so they must be set here before any row is
    ''' processed.
    ''' </summary>
    Public Sub ConvertMarriageLicenses(conSrc As OdbcConnection, conDest As SqlConnection)
        Dim commandSrc As New OdbcCommand
        Dim commandDest As New SqlCommand
        commandSrc.Connection = conSrc
        commandDest.Connection = conDest

        Dim query As String

        Dim dataAdapter As New OdbcDataAdapter
        Dim srcdataTable As New DataTable
        Dim logs As New List(Of ConversionLog)

        ' Concatenating String.Empty turns a Nothing text into an empty string. A trailing
        ' backslash is then added unless the path is empty or already ends with one, so "C:\src"
        ' becomes "C:\src\" before the marriage folder is appended.
        Dim srcImagePath As String = frmMain.txtSrcImages.Text & String.Empty
        If Not (String.IsNullOrEmpty(srcImagePath) OrElse srcImagePath.EndsWith("\")) Then srcImagePath &= "\"
        imageSourcePath = srcImagePath & marriagesSourceImageFolder
        ' Move takes precedence over CopySkip; if neither button is checked, images are copied
        ' with overwrite.
        If frmMain.radMove.Checked Then
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If

        'load destination path for images
        query = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        commandDest.CommandText = query
        ' The resource_path option followed by "\Images\" becomes the root folder for copied
        ' images.
        destinationPath = commandDest.ExecuteScalar & "\Images\"

        ' All three lookups are loaded up front and keyed by image link, so each document row
        ' fetches its related data without another query.
        Dim addressList = loadAddressData(conSrc, marriageLicensesMailbackTable, "Marriage Addresses")
        Dim partiesList = loadMarriageNamesData(conSrc, logs, marriageLicensesPartyTable, "Marriages Names")
        Dim notesList = loadNotesData(conSrc, marriageLicensesNotesTable, "Marriage Notes Data")

        'add main query to command
        query = "SELECT * FROM [Marriages_DOCS.TXT]"
        commandSrc.CommandText = query
        dataAdapter.SelectCommand = commandSrc
        dataAdapter.Fill(srcdataTable)
        ' As in loadTrusteeSaleNamesData, the table fill only supplies the row count for progress.
        Dim status As New Status(srcdataTable.Rows.Count)
        Dim odbcDataReader = commandSrc.ExecuteReader()

        While odbcDataReader.Read()
            ' Cancellation is checked before each row, so the row in progress finishes and no
            ' further rows start.
            If frmMain.CheckBoxCancel.Checked Then
                status.UpdateMessage("Cancelled", True)
                Exit While
            End If
            status.incrementCount()
            Dim imageLink As String = GetDataField(odbcDataReader, docImageLinkField)
            status.UpdateStatus("Converting ML# " + GetDataField(odbcDataReader, marriageLicenseNumberField), False)
            Dim addresses As New Dictionary(Of String, String)
            ' A missing key makes Item throw. The Catch turns that into Nothing, which
            ' ProcessMarriageLicense reads as no addresses; the names and notes lookups below work
            ' the same way.
            Try
                addresses = addressList.Item(imageLink)
            Catch ex As Exception
                addresses = Nothing
            End Try
            Dim names As New Dictionary(Of String, String)
            Try
                names = partiesList.Item(imageLink)
            Catch ex As Exception
                names = Nothing
            End Try
            Dim notes As New List(Of String)
            Try
                notes = notesList.Item(imageLink)
            Catch ex As Exception
                notes = Nothing
            End Try
            'process the current row
            ProcessMarriageLicense(odbcDataReader, conDest, True, logs, addresses, names, notes)
        End While
        odbcDataReader.Close()
        commandSrc.Dispose()
        commandDest.Dispose()
    End Sub

    ''' <summary>
    ''' Converts one source row. When names and a document type exist, it validates and inserts a
    ''' document record, stores a marriage license and its parties, and handles images; otherwise it
    ''' logs the row as invalid. Logs collect in the shared list and are stored and cleared before
    ''' returning, so the list starts empty for the next row.
    ''' </summary>
    Public Sub ProcessMarriageLicense(ByVal odbcDataReader As OdbcDataReader _
                                  , ByVal conDest As SqlClient.SqlConnection _
                                  , convertingImages As Boolean _
                                  , logs As List(Of ConversionLog) _
                                  , docAddresses As Dictionary(Of String, String) _
                                  , docNames As Dictionary(Of String, String) _
                                  , docNoteList As List(Of String))
        ' Template carrying the Marriage section. Validators receive it with the log list so their
        ' entries share that context, and its DocNumber is filled in once the license number is
        ' known.
        Dim logTemplate = New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString}
        Dim validatorML As New MarriageLicensesValidator
        ' Stays 0 until the document insert returns an ID, so logs written before or without a
        ' successful insert carry 0.
        Dim recordingID As Integer = 0
        ' Declared outside the Try so the outer Catch can report the cleaned number if a later
        ' step throws.
        Dim docNumToLog As String = String.Empty
        Dim licenseID As Nullable(Of Integer)

        Try

            'SET DOCUMENT PROPERTIES
            Dim oDocumentsValidator As New DocumentsValidator

            ' Get field values

            Dim imageLink As String = GetDataField(odbcDataReader, docImageLinkField)

            Dim deptName = "Marriage"
            ' The department ID is looked up again for every row.
            Dim deptID As Integer = GetDepartmentID(conDest, deptName)
            oDocumentsValidator.setDepartmentID(deptID)


            Dim licenseNumber = GetDataField(odbcDataReader, marriageLicenseNumberField)
            Dim docType = GetDataField(odbcDataReader, "DocType")
            ' Both a names entry and a non-empty DocType are required. Otherwise nothing is
            ' inserted and the Else branch logs an invalid entry.
            If Not IsNothing(docNames) And Not String.IsNullOrEmpty(docType) Then
                oDocumentsValidator.setInstrumentName(conDest, docType, True, logs, logTemplate)

                ' The number is cleaned and normalized before use, so the license, the document
                ' and the log template all carry the same value.
                licenseNumber = Cleaner.cleanText(licenseNumber, logs, logTemplate)
                licenseNumber = GlobalMethods.FixDocumentNumbers(licenseNumber)

                validatorML.setLicenseNumber(licenseNumber)
                logTemplate.DocNumber = licenseNumber
                oDocumentsValidator.setDocNumber(licenseNumber)
                docNumToLog = licenseNumber

                Dim recordDate As String = GetDataField(odbcDataReader, recordDateField)
                Dim recordTime As String = GetDataField(odbcDataReader, recordTimeField)
                ' Date and time fields are joined with a space and parsed together. The result
                ' serves as the recording date, the license recorded date and the application
                ' date.
                Dim RecordDateTime As DateTime = ParseDateTime(recordDate & " " & recordTime, DATE_TIME_FORMAT, "RecordingDateTime", True, Nothing, logs, logTemplate)
                validatorML.setRecordedDate(RecordDateTime, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, logTemplate)
                oDocumentsValidator.setRecordingDateTime(RecordDateTime, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, logTemplate)
                validatorML.setApplicationDate(RecordDateTime, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, logTemplate)
                Dim marriageDateString As String = GetDataField(odbcDataReader, marriageDateField)
                ' A value starting with eight zeros marks a missing marriage date, and the
                ' document and marriage dates are then left unset.
                If Not IsNothing(marriageDateString) And Not marriageDateString.StartsWith("00000000") Then
                    Dim marriageDate As DateTime = ParseDateTime(marriageDateString, DATE_FORMAT, marriageDateField, True, Nothing, logs, logTemplate)
                    oDocumentsValidator.setDocumentDate(marriageDate, True, logs, logTemplate)
                    validatorML.setMarrigeDate(marriageDate, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, logTemplate)
                End If
                Dim instrVol As String = GetDataField(odbcDataReader, docBookField)
                Dim instrBook As String = GetDataField(odbcDataReader, docVolField)
                ' A field of five zeros means no value, so book and page become Nothing.
                If instrBook.Equals("00000") Then instrBook = Nothing
                Dim instrPg As String = GetDataField(odbcDataReader, docPageField)
                If instrPg.Equals("00000") Then instrPg = Nothing
                ' Book, volume and page are set only when book or page has a value.
                If Not String.IsNullOrEmpty(instrBook) Or Not String.IsNullOrEmpty(instrPg) Then

                    ' Leading zeros are trimmed, so "00123" becomes "123".
                    instrVol = instrVol.TrimStart("0"c)
                    If Not String.IsNullOrEmpty(instrBook) Then instrBook = instrBook.TrimStart("0"c)
                    If Not String.IsNullOrEmpty(instrPg) Then instrPg = instrPg.TrimStart("0"c)

                    oDocumentsValidator.setBook(instrBook, logs, logTemplate)
                    oDocumentsValidator.setVolume(instrVol, logs, logTemplate)
                    ' A page letter is appended to the page, so page "45" with letter "A" becomes
                    ' "45A".
                    Dim instrPgLtr As String = GetDataField(odbcDataReader, docPageLetterField)
                    If String.IsNullOrEmpty(instrPgLtr) Then
                        oDocumentsValidator.setPage(instrPg, logs, logTemplate)
                    Else
                        oDocumentsValidator.setPage(instrPg & instrPgLtr, logs, logTemplate)
                    End If

                End If


                oDocumentsValidator.setPages(ParseInteger(GetDataField(odbcDataReader, "NumPages"), "NumPages", True, 0, logs, logTemplate), True, logs, logTemplate)

                'Set return information
                If Not IsNothing(docAddresses) Then
                    ' Each address key is read directly, so an address entry must hold every
                    ' return field used here.
                    oDocumentsValidator.setReturnTo(docAddresses(returnToField), True, logs, logTemplate)
                    oDocumentsValidator.setReturnAdd1(docAddresses(returnAdd1Field), True, logs, logTemplate)
                    validatorML.setMailToStreet(docAddresses(returnAdd1Field), True, logs, logTemplate)
                    oDocumentsValidator.setReturnAdd2(docAddresses(returnAdd2Field), True, logs, logTemplate)
                    oDocumentsValidator.setReturnCity(docAddresses(returnCityField), True, logs, logTemplate)
                    validatorML.setMailToCity(docAddresses(returnCityField), True, logs, logTemplate)
                    Dim stateName = docAddresses(returnStateField)
                    ' The state is resolved to an ID against the destination database only when a
                    ' state name is present.
                    If Not String.IsNullOrEmpty(stateName) Then
                        oDocumentsValidator.setReturnState(stateName, True, logs, logTemplate)
                        validatorML.setMailToState(GlobalMethods.GetStateID(conDest, stateName), conDest, logs, logTemplate)
                    End If
                    oDocumentsValidator.setReturnZip(docAddresses(returnZipField), True, logs, logTemplate)
                    validatorML.setMailToZip(docAddresses(returnZipField), True, logs, logTemplate)
                End If

                ' The document's own notes field is set first, then each extra note from the notes
                ' table is passed to setNotes in list order.
                oDocumentsValidator.setNotes(GetDataField(odbcDataReader, docNotesField), logs, logTemplate)
                If Not docNoteList Is Nothing AndAlso docNoteList.Count > 0 Then
                    For Each remark In docNoteList
                        oDocumentsValidator.setNotes(remark, logs, logTemplate)
                    Next
                End If

                'Set financial
                Dim fee1 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField1), feeField1, True, 0, logs, logTemplate)
                Dim fee2 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField2), feeField2, True, 0, logs, logTemplate)
                Dim fee3 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField3), feeField3, True, 0, logs, logTemplate)
                Dim fee4 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField4), feeField4, True, 0, logs, logTemplate)
                Dim fee5 As Decimal = ParseDecimal(GetDataField(odbcDataReader, feeField5), feeField5, True, 0, logs, logTemplate)
                ' The filing fee is the sum of the five fee fields; for example, 10, 5, 0, 0 and
                ' 2.50 give 17.50.
                Dim recordingFee = fee1 + fee2 + fee3 + fee4 + fee5
                oDocumentsValidator.setFilingFee(recordingFee, logs, logTemplate)

                'insert new DocumentsValidator record and get new ID
                Dim oDocObj = oDocumentsValidator.Validate(logs, logTemplate)
                ' The document is inserted first because the conversion key, instrument, event log
                ' and recorded document ID below all need its ID.
                recordingID = InsertDocRecord(conDest, oDocObj)

                'store a reference in our conversionKey table so that we can get back to the tx_id given the docID --Transaction ID will most likely be needed when moving images
                If recordingID > 0 Then
                    ' These follow-up records are written only when the insert returned a positive
                    ' ID. The conversion key ties the new document ID to the source image link.
                    Dim convKey As New ConversionKey With {.DocID = recordingID,
                                                           .DocumentID = imageLink, .Department = "Marriage",
                                                           .AttachmentID = String.Empty}
                    ConversionKeyProvider.StoreConversionKey(convKey)

                    Dim oInstrumentObj = oDocumentsValidator.ValidateDocInstrument(recordingID)
                    DocumentInstruments.StoreDocumentInstrument(oInstrumentObj)
                    InsertEventLogs(conDest, recordingID, logTemplate.DocNumber, GlobalMethods.EventType.Recorded, 0) 'log record conversion in event log table
                    validatorML.setRecordedDocID(recordingID) 'Web only

                End If
                ' Logs gathered so far are stamped with the new document ID (0 if the insert
                ' returned none), then stored and cleared. Entries added later are stored at the
                ' end of the method.
                If logs.Any() Then
                    For Each log In logs
                        log.DocID = recordingID
                    Next
                    ConversionLogProvider.StoreConversionLogs(logs)
                    logs.Clear()
                End If

                Dim validatedML As New Domain.MarriageLicense
                ' The license is validated after the document insert, so it carries the recorded
                ' document ID whenever one was set.
                validatedML = validatorML.Validate()
                Dim lst = New List(Of Domain.MarriageLicense)
                lst.Add(validatedML)
                StoreLicenses(lst)
                ' The new license ID is read right after StoreLicenses so both party records below
                ' can be linked to this license.
                licenseID = GetNewRecordID(conDest, "MarriageLicenses")

                If Not IsNothing(docNames) Then

                    ' Names are read by the groom and bride keys; a missing key throws and is
                    ' handled by the outer Catch.
                    processGroomPartyOneData(docNames(groomNameType), conDest, recordingID, licenseNumber, logTemplate, logs, licenseID)

                    processBridePartyTwoData(docNames(brideNameType), conDest, recordingID, licenseNumber, logTemplate, logs, licenseID)

                    ' A third name is not stored as a party; only the entry under the other-name
                    ' key is recorded in an exception log.
                    If docNames.Count > 2 Then
                        Dim extraNamesLog = New ConversionLog With {.DocID = recordingID _
                                        , .DocNumber = licenseNumber _
                                        , .OriginalValue = String.Empty _
                                        , .NewValue = docNames(otherNameType) _
                                        , .Exception = "More than two names" _
                                        , .InnerException = String.Empty _
                                        , .Comment = "Addtional name one marriage license record" _
                                        , .ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString _
                                        , .Type = GlobalMethods.EventType.Exception.ToString}
                        logs.Add(extraNamesLog)

                    End If
                End If

                'BOOKDOCS
                Try

                    ' Images are handled only when converting images and the image-exists field
                    ' starts with "Y". The inner Try logs an image failure as an image exception,
                    ' so it never reaches the outer Catch, which reports record-writing failures.
                    If convertingImages = True Then

                        Dim imageSuccess As String = GetDataField(odbcDataReader, imageExistsField)
                        If imageSuccess.StartsWith("Y") Then
                            Dim commandDest As New SqlCommand
                            commandDest.Connection = conDest
                            ProcessImages(odbcDataReader, conDest, commandDest, imageSourcePath, destinationPath, imageCopyMoveType, logs)
                            commandDest.Dispose()
                        End If

                    End If
                Catch iex As Exception
                    Dim imageLog = New ConversionLog With {.DocID = recordingID _
                                    , .DocNumber = licenseNumber _
                                    , .OriginalValue = String.Empty _
                                    , .NewValue = String.Empty _
                                    , .Exception = iex.Message _
                                    , .InnerException = String.Empty _
                                    , .Comment = "Exception processing document images" _
                                    , .ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString _
                                    , .Type = GlobalMethods.EventType.Exception.ToString}
                    logs.Add(imageLog)
                End Try
            Else
                ' Invalid rows keep recordingID 0 because no insert was attempted.
                Dim invalidLog = New ConversionLog With {.DocID = recordingID _
                                , .DocNumber = licenseNumber _
                                , .OriginalValue = String.Empty _
                                , .NewValue = String.Empty _
                                , .Exception = "Invalid Marriage Document" _
                                , .InnerException = String.Empty _
                                , .Comment = "Marriage Record with no Doc type and no names Document not converted" _
                                , .ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString _
                                , .Type = GlobalMethods.EventType.Invalid_Entry.ToString}
                logs.Add(invalidLog)
            End If

        Catch ex As Exception
            ' Any exception in the record steps lands here; docNumToLog holds the cleaned number
            ' if it was set, and is empty otherwise.
            Dim exceptionLog = New ConversionLog With {.DocID = recordingID _
                , .DocNumber = docNumToLog _
                , .OriginalValue = String.Empty _
                , .NewValue = String.Empty _
                , .Exception = ex.Message _
                , .InnerException = String.Empty _
                , .Comment = "Exception occurred writing marriage license record" _
                , .ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString _
                , .Type = GlobalMethods.EventType.Exception.ToString}
            logs.Add(exceptionLog)
        End Try
        ' Final flush, so logs from names, images or exceptions are stored and the shared list is
        ' empty for the next row.
        If logs.Any() Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Stores the bride both as a document party and as a marriage party linked to the license. The
    ''' full name is split on spaces as last, then first, then middle: "SMITH JANE ANN" gives last
    ''' SMITH, first JANE, middle ANN, and a single word is all last name.
    ''' </summary>
    Public Sub processBridePartyTwoData(brideFullName As String, conDest As SqlClient.SqlConnection, iDocID As Integer, docNumToLog As String, logTemplate As ConversionLog, logs As List(Of ConversionLog), licenseId As Nullable(Of Integer))
        Dim mpList As New List(Of Domain.MarriageParty)

        Try
            Dim partyList As New List(Of Party)
            ' Recorded on the document as party type 2 with sort order 1.
            Dim oparty As New Party With {.DocumentID = iDocID _
                                          , .PartyName = brideFullName _
                                          , .PartyType = 2 _
                                          , .SortOrder = 1}
            partyList.Add(oparty)

            If partyList.Any() Then
                Parties.StoreParties(partyList)
            End If

            Dim brideValidator As New MarriagePartiesValidator
            brideValidator.setLicenseID(licenseId)
            brideValidator.setType(MarriagePartiesValidator.Type.Bride)

            Dim lastName As String = brideFullName
            Dim firstName As String = ""

            Dim middleName As String = ""


            ' Each split keeps the text after the first space as the remainder, so any further
            ' words stay in the middle name.
            If lastName.Contains(" ") Then
                firstName = lastName.Substring(lastName.IndexOf(" ") + 1)
                lastName = lastName.Substring(0, lastName.IndexOf(" "))
            End If
            If firstName.Contains(" ") Then
                middleName = firstName.Substring(firstName.IndexOf(" ") + 1)
                firstName = firstName.Substring(0, firstName.IndexOf(" "))
            End If

            ' A middle part that still holds a space means four or more words. For example, "SMITH
            ' JANE ANN MARIE" gives middle "ANN MARIE"; it is logged but still stored.
            If middleName.Contains(" ") Then
                Dim tooManyNamesLog As New ConversionLog With {.DocID = iDocID _
                      , .DocNumber = docNumToLog _
                      , .OriginalValue = String.Empty _
                      , .NewValue = brideFullName _
                      , .Exception = "Bride Name with more than 4 parts" _
                      , .InnerException = String.Empty _
                      , .Comment = "Bride Name Issue" _
                      , .ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString _
                      , .Type = GlobalMethods.EventType.Too_Many_Names.ToString}
                logs.Add(tooManyNamesLog)
            End If


            brideValidator.setFirstName(firstName, True, logs, logTemplate)
            brideValidator.setMiddleName(middleName, True, logs, logTemplate)
            brideValidator.setLastName(lastName, True, logs, logTemplate)

            Dim validatedMP As New Domain.MarriageParty
            validatedMP = brideValidator.Validate
            mpList.Add(validatedMP)
            DataController.MarriageParty.StoreMarriageParties(mpList)
        Catch ex As Exception
            ' A failure is logged under the Parties section with the document ID and number passed
            ' in.
            Dim exceptionLog As New ConversionLog With {.DocID = iDocID _
                  , .DocNumber = docNumToLog _
                  , .OriginalValue = String.Empty _
                  , .NewValue = String.Empty _
                  , .Exception = ex.Message _
                  , .InnerException = String.Empty _
                  , .Comment = "Exception occurred writing marriage bride/party one record" _
                  , .ConversionSection = GlobalMethods.ConversionSections.Parties.ToString _
                  , .Type = GlobalMethods.EventType.Exception.ToString}
            logs.Add(exceptionLog)
        End Try
        ' Logs are stored and cleared here as well, so this method's entries are written before
        ' control returns to ProcessMarriageLicense.
        If logs.Any() Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub
End Module
