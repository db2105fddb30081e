' Converts the Brands document table from an ODBC text source into the SQL Server destination, and
' drives the Real Property document conversion the same way. ConvertBrands first sets module-level
' image paths and the copy/move mode from the main form. It then loads mailback addresses keyed by
' image link and passes each source row to ProcessBrands with that row's addresses. ProcessBrands
' validates the row, inserts the document and its related records, and flushes the shared log list
' after each phase. ConvertDocuments counts the Real Property rows, then streams them to
' ProcessDocumentRecords until the reader ends or the user cancels.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Collections.Generic

Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports ConversionStorage.Repositories.SQL

Partial Module modMain

#Region " Public Declarations "

#End Region

#Region " Private Declarations "

#End Region

#Region " Sub Routines "

    '** Convert Brands Table
    '** Incoming parameters are open connections
    Public Sub ConvertBrands(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim daSrc As New Odbc.OdbcDataAdapter
        Dim dt As New DataTable
        ' One list is reused for every row; ProcessBrands stores its entries and clears it, so
        ' each row starts with an empty list.
        Dim conversionLogs As New List(Of ConversionStorage.Domain.ConversionLog)
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest


        Dim readerSrc As Odbc.OdbcDataReader
        Dim sql As String

        '** Determine the images path
        Dim imagesPath As String = frmMain.txtSrcImages.Text & String.Empty
        ' Adds a trailing backslash only when the path is non-empty and lacks one, so "C:\Imgs"
        ' becomes "C:\Imgs\" before the brands folder name is appended.
        If Not (String.IsNullOrEmpty(imagesPath) OrElse imagesPath.EndsWith("\")) Then imagesPath += "\"
        imageSourcePath = imagesPath & brandsSourceImageFolder

        '** Determine the Image Processing type
        If (frmMain.radMove.Checked) Then
            ' Move takes priority over the copy options; if neither radio button is checked,
            ' CopyOverwrite is used.
            imageCopyMoveType = GlobalMethods.CopyOrMoveImage.Move
        Else
            If (frmMain.radCopySkip.Checked) Then
                imageCopyMoveType = GlobalMethods.CopyOrMoveImage.CopySkip
            Else
                imageCopyMoveType = GlobalMethods.CopyOrMoveImage.CopyOverwrite
            End If
        End If
        '** Get the destination images path from Options
        sql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = sql
        ' Appends the Images subfolder to the stored resource path; if no option row exists, the
        ' scalar is Nothing and the result is just "\Images\".
        destinationPath = cmdDest.ExecuteScalar & "\Images\"

        '** load mailback data first
        Dim docAddresses As Dictionary(Of String, Dictionary(Of String, String)) = loadAddressData(conSrc, brandsMailbackTable, "Brand Addresses")

        Dim intRowCount As Integer = 0

        sql = "SELECT * FROM [Brands_DOCS.TXT]"
        cmdSrc.CommandText = sql
        daSrc.SelectCommand = cmdSrc
        ' The filled table is used only to size the progress counter; the rows themselves are read
        ' again through the reader below.
        daSrc.Fill(dt)
        intRowCount = dt.Rows.Count
        Dim oStatus As New Status(intRowCount)
        readerSrc = cmdSrc.ExecuteReader
        While readerSrc.Read

            ' Cancellation is checked before each row, so the current row always finishes before
            ' the loop stops.
            If frmMain.CheckBoxCancel.Checked = True Then
                oStatus.UpdateMessage("Cancelled", True)
                Exit While
            End If
            oStatus.incrementCount()
            oStatus.UpdateStatus("Converting Brand Doc# " & FixDocumentNumbers(GetDataField(readerSrc, "DocNumber")), False)

            Dim imageLink As String = GetDataField(readerSrc, docImageLinkField)
            ' A missing image link throws from the dictionary indexer, and the catch turns that
            ' into Nothing, which makes ProcessBrands skip the return-to fields.
            Dim addresses As New Dictionary(Of String, String)
            Try
                addresses = docAddresses(imageLink)
            Catch ex As Exception
                addresses = Nothing
            End Try
            ProcessBrands(readerSrc, conSrc, conDest, True, conversionLogs, addresses)
        End While
        readerSrc.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub
    '**
    '** Converts the County information for BRANDS department.
    '**
    Public Sub ProcessBrands(ByVal odbcDataReader As Odbc.OdbcDataReader, _
                             ByVal conSrc As Odbc.OdbcConnection, _
                             ByVal conDest As SqlConnection, _
                             ByVal convertingImages As Boolean, _
                             ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), _
                             ByVal docAddresses As Dictionary(Of String, String))

        ' One validator per row gathers every field and then builds the Document; fields that fail
        ' validation are recorded in the shared logs.
        Dim validator As New DocumentsValidator
        Dim departmentID As Integer = 0

        ' The doc number stays "Unknown" until the source number is cleaned, so failures before
        ' that point are logged under "Unknown".
        Dim userLog As New ConversionStorage.Domain.ConversionLog With _
            {
             .DocNumber = "Unknown",
             .ConversionSection = GlobalMethods.ConversionSections.Brands.ToString
            }
        ' docID stays 0 unless the insert succeeds; every log flushed for this row is stamped with
        ' this value.
        Dim docID As Integer = 0

        Try
#Region "Get Department ID"

            Dim deptDescription As String = brandsSourceImageFolder  'FileDirectory

            ' The department is resolved from the brands image folder name, not from any column in
            ' the row.
            departmentID = GetDepartmentID(conDest, deptDescription)
            validator.setDepartmentID(departmentID)


#End Region

#Region "Validate Document Number"

            Dim DocumentNumber As String = GetDataField(odbcDataReader, "DocNumber")
            DocumentNumber = Cleaner.cleanText(DocumentNumber, logs, userLog)
            ' The number is cleaned of bad characters first and then normalized, and the result
            ' also labels this row's log entries.
            DocumentNumber = FixDocumentNumbers(DocumentNumber)
            userLog.DocNumber = DocumentNumber
            validator.setDocNumber(DocumentNumber)

#End Region

#Region "Validate Recording Date and Time"

            Dim strRecDate As String = GetDataField(odbcDataReader, recordDateField)
            Dim strRecTime As String = GetDataField(odbcDataReader, recordTimeField)
            ' Date and time columns are joined with a space and parsed as one value using
            ' DATE_TIME_FORMAT.
            Dim recordDate As DateTime = ParseDateTime(strRecDate + " " + strRecTime, DATE_TIME_FORMAT, "RecordingDateTime", True, Nothing, logs, userLog)
            validator.setRecordingDateTime(recordDate, DATE_TIME_FORMAT, DEFAULT_DATE, True, logs, userLog)

#End Region

#Region "Validate Document Date"

            Dim strDocDate As String = GetDataField(odbcDataReader, documentDateField)
            ' A document date beginning with eight zeros is treated as blank, so the document date
            ' is left unset rather than parsed.
            If Not IsNothing(strDocDate) And Not strDocDate.StartsWith("00000000") Then
                Dim documentDate As DateTime = ParseDateTime(strDocDate, DATE_FORMAT, "DocumentDate", True, Nothing, logs, userLog)
                validator.setDocumentDate(documentDate, True, logs, userLog)

            End If

#End Region

#Region "Map the Document Notes Field"

            Dim docNotes As String = GetDataField(odbcDataReader, docNotesField)
            validator.setNotes(docNotes, logs, userLog)

#End Region

#Region "Validate Pages"
            Dim numPages As Integer = ParseInteger(GetDataField(odbcDataReader, "NumPages"), "NumPages", True, 0, logs, userLog)
            validator.setPages(numPages, True, logs, userLog)
#End Region

#Region "Validate Instrument Name"

            Dim instrumentname As String = GetDataField(odbcDataReader, "DocType")
            validator.setInstrumentName(conDest, instrumentname, True, logs, userLog)
#End Region

#Region "Validate Return To Information"
            If Not IsNothing(docAddresses) Then
                ' Each indexer throws if its key is absent; that is caught below and logged as a
                ' document-record exception.
                validator.setReturnTo(docAddresses(returnToField), True, logs, userLog)
                validator.setReturnAdd1(docAddresses(returnAdd1Field), True, logs, userLog)
                validator.setReturnAdd2(docAddresses(returnAdd2Field), True, logs, userLog)
                validator.setReturnCity(docAddresses(returnCityField), True, logs, userLog)
                validator.setReturnState(docAddresses(returnStateField), True, logs, userLog)
                validator.setReturnZip(docAddresses(returnZipField), True, logs, userLog)
            End If
#End Region

            Dim Document As ConversionStorage.Domain.Document = validator.Validate(logs, userLog)
            ' Only when the insert reports affected rows are the ID lookup and the dependent
            ' image, instrument, event and custom-field records created.
            If InsertDocRecord(conDest, Document) > 0 Then
                ' Reads the ID of the row just inserted into Documents; it must run straight after
                ' InsertDocRecord, before any other insert on this connection.
                docID = GetNewRecordID(conDest, "Documents")
#Region "Create Doc Image Record and Move Image"

                Dim ImageLink As String = GetDataField(odbcDataReader, docImageLinkField)
                ' Links the new DocID to the source image link and brands folder, with no
                ' attachment, so the image can later be matched to this document.
                Dim conversionKey = New ConversionStorage.Domain.ConversionKey With {.DocID = docID, .DocumentID = ImageLink, .Department = brandsSourceImageFolder, .AttachmentID = String.Empty}
                ConversionKeyProvider.StoreConversionKey(conversionKey)

#End Region

#Region "Create Document Instrument Record"

                Dim docInstrument As ConversionStorage.Domain.DocumentInstrument = validator.ValidateDocInstrument(docID)
                DocumentInstruments.StoreDocumentInstrument(docInstrument)

                InsertEventLogs(conDest, docID, userLog.DocNumber, 1, 0)
#End Region

#Region "Save Custom Field"
                ' The DocType text is saved a second time as the value of the ANIMAL TYPE custom
                ' field in the BRANDS group.
                Dim instrumentGroupID As Integer = GetCustomeFieldGroupID(conDest, "BRANDS")
                Dim customFieldID As Integer = 0

                customFieldID = GetCustomFieldID(conDest, instrumentGroupID, "ANIMAL TYPE")

                Dim customFields = New ConversionStorage.Domain.CustomFieldValue With _
                   {
                    .FieldID = customFieldID,
                    .DocID = docID,
                    .FieldValue = instrumentname
                   }
                ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(customFields)
#End Region
            End If

            ' Logs are flushed here on success so they carry the real docID; the flush after the
            ' catch then stores only an exception entry, if one was added.
            If logs.Any Then
                For Each log As ConversionStorage.Domain.ConversionLog In logs
                    log.DocID = docID
                Next
                ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

        Catch ex As Exception
            ' The exception keeps whatever docID was reached, so a failure after the insert still
            ' points to the created document.
            Dim exceptionLog As New ConversionStorage.Domain.ConversionLog With _
                {
                 .DocID = docID,
                 .DocNumber = userLog.DocNumber,
                 .OriginalValue = String.Empty,
                 .NewValue = String.Empty,
                 .Exception = ex.Message,
                 .InnerException = String.Empty,
                 .Comment = "Exception occurred writing document record",
                 .ConversionSection = GlobalMethods.ConversionSections.Brands.ToString,
                 .Type = GlobalMethods.EventType.Exception.ToString
                }
            logs.Add(exceptionLog)
        End Try

        ' Stores any exception log from the block above, or any entries left in the list when
        ' ProcessBrands was called.
        If logs.Any Then
            For Each log As ConversionStorage.Domain.ConversionLog In logs
                log.DocID = docID
            Next
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

        Try
            If (convertingImages) Then

                ' Reads the image flag column; only values starting with "Y" count as having
                ' images.
                Dim imagesPresent As String = GetDataField(odbcDataReader, imageExistsField)
                If (imagesPresent.StartsWith("Y")) Then
                    Dim imageLink As String = GetDataField(odbcDataReader, docImageLinkField)
                End If
            End If

        Catch ex As Exception
            Dim exceptionLog As New ConversionStorage.Domain.ConversionLog With _
                {
                 .DocID = docID,
                 .DocNumber = userLog.DocNumber,
                 .OriginalValue = String.Empty,
                 .NewValue = String.Empty,
                 .Exception = ex.Message,
                 .InnerException = String.Empty,
                 .Comment = "Exception occurred processing document images",
                 .ConversionSection = GlobalMethods.ConversionSections.Brands.ToString,
                 .Type = GlobalMethods.EventType.Exception.ToString
                }
            logs.Add(exceptionLog)
        End Try
        ' A third flush stores the entry from the image-processing catch, so the list is empty
        ' when the next row starts.
        If logs.Any Then
            For Each log As ConversionStorage.Domain.ConversionLog In logs
                log.DocID = docID
            Next
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub


    ''' <summary>
    ''' The source connection arrives typed as Object, so the commands and adapter below are also
    ''' Objects and their members are bound late.
    ''' </summary>
    Public Sub ConvertDocuments(ByVal conSrc As Object, ByVal sqlDestConnection As System.Data.SqlClient.SqlConnection)

        Dim cmdSrc As Object
        Dim dtSrc As New DataTable
        Dim cmdDest As New SqlCommand
        Dim cmdTemp As Object
        Dim daSrc As Object
        Dim addresses As New Dictionary(Of String, String)
        Dim ConversionLogs As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim userLog As New ConversionStorage.Domain.ConversionLog
        Dim MapKey As String = String.Empty
        Dim sql As String
        Dim reader As Odbc.OdbcDataReader
        Dim oStatus As Status
        Dim intRowCount As Integer = 0

        cmdSrc = New Odbc.OdbcCommand
        cmdTemp = New Odbc.OdbcCommand
        daSrc = New Odbc.OdbcDataAdapter

        cmdSrc.Connection = conSrc
        cmdTemp.Connection = conSrc

        cmdDest.Connection = sqlDestConnection

        sql = "SELECT * FROM [Real Property_DOCS.TXT] ORDER BY RecordDate, DocNumber "
        cmdSrc.CommandText = sql

        ' Network-deployed runs, or runs with the data-table option off, use a COUNT query;
        ' otherwise the whole sorted result is loaded once just to count it.
        If (System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed) Or _
            Not frmMain.chkDataTable.Checked Then

            cmdTemp.CommandText = "SELECT COUNT(*) FROM [Real Property_DOCS.TXT]"
            ' Concatenating with an empty string and applying Val turns a null count into 0
            ' instead of raising an error.
            intRowCount = Val(cmdTemp.ExecuteScalar & "")
        Else
            daSrc.SelectCommand = cmdSrc
            ' A timeout of zero lets the full-table fill run without a time limit.
            daSrc.SelectCommand.CommandTimeout = 0
            daSrc.Fill(dtSrc)

            intRowCount = dtSrc.Rows.Count
        End If

        oStatus = New Status(intRowCount)

        ' Rows are streamed in RecordDate, then DocNumber, order from the same sorted query.
        reader = cmdSrc.executeReader

        ' The loop stops when the reader runs out or the cancel box is checked; the counter is
        ' advanced before each row is handed on.
        Do While reader.Read And Not frmMain.CheckBoxCancel.Checked
            oStatus.incrementCount()
            ' The same address dictionary and log list are passed to every row.
            ProcessDocumentRecords(reader, sqlDestConnection, cmdDest, oStatus, ConversionLogs, addresses)
        Loop

        ' Only the reader and commands are released here; both connections were opened by the
        ' caller and stay open.
        reader.Close()

        cmdDest.Dispose()
        cmdSrc.Dispose()
        cmdTemp.Dispose()
    End Sub

#End Region


End Module
