' Converts mailback return addresses, document parties, brand parties and legal descriptions from
' flat-file source tables read over ODBC into the destination database. Each ConvertX sub counts
' the source rows to size a Status progress display, then streams the rows through an
' OdbcDataReader and hands each row to the matching ProcessX sub. Each ProcessX sub resolves the
' row's DocImageLink to an existing destination document ID through GetKeyId, passes the fields
' through a validator, and stores or updates the result through DataController. Log entries
' gathered for a row are stored and the list is cleared before the next row is read.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionReview
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain

Partial Module modMain

#Region " Conversion Subs "
    ''' <summary>
    ''' Updates return-to address fields on documents that already exist in the destination. Source
    ''' rows come in DocImageLink order, and one log list is shared by every ProcessMailback call,
    ''' which empties it after each row.
    ''' </summary>
    Sub ConvertMailback(ByVal conSrc As OdbcConnection, ByVal sqlDestConnection As SqlConnection)

        Dim dt As New DataTable
        Dim sqlDestCmd As New SqlCommand
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)()
        Dim odbcDataReader As OdbcDataReader

        Dim strQuery As String
        Dim status As Status
        Dim intRows As Integer = 0
        ' Declared As Object, so calls on these commands and the adapter are resolved at run time;
        ' that is why the lowercase executeReader call below still binds to ExecuteReader.
        Dim odbcSrcCmd As Object = New OdbcCommand
        Dim odbcCountCmd As Object = New OdbcCommand

        Dim da As Object = New OdbcDataAdapter

        odbcSrcCmd.Connection = conSrc
        odbcCountCmd.Connection = conSrc
        sqlDestCmd.Connection = sqlDestConnection

        strQuery = "SELECT * FROM [Real Property_MBKS.TXT] ORDER BY DocImageLink"
        odbcSrcCmd.CommandText = strQuery

        ' The row total comes from a COUNT(*) query when the app is network deployed or the
        ' data-table option is off. Otherwise the whole table is filled into a DataTable just to
        ' count it, and the reader below reads the same rows a second time.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Or (Not frmMain.chkDataTable.Checked) Then
            odbcCountCmd.CommandText = "SELECT COUNT(*) FROM [Real Property_MBKS.TXT]"
            ' Appending an empty string turns a Nothing result into text, so Val returns 0 instead
            ' of failing and Status starts with a total of zero.
            intRows = Val(odbcCountCmd.ExecuteScalar & "")
        Else
            da.SelectCommand = odbcSrcCmd
            ' A timeout of zero lets the fill of a large source table run without a command
            ' timeout.
            da.SelectCommand.CommandTimeout = 0
            da.Fill(dt)
            intRows = dt.Rows.Count
        End If

        status = New Status(intRows)

        odbcDataReader = odbcSrcCmd.executeReader()
        ' And evaluates both sides, so Read advances the reader even on the pass where the cancel
        ' box is checked; that row is read but never processed.
        While odbcDataReader.Read And Not frmMain.CheckBoxCancel.Checked
            status.incrementCount()
            ' The progress text shows the source DocNumber after FixDocumentNumbers, not the
            ' number stored in the destination.
            status.UpdateStatus("Updating Mailback doc " & FixDocumentNumbers(GetDataField(odbcDataReader, "DocNumber")), False)
            ProcessMailback(odbcDataReader, sqlDestConnection, sqlDestCmd, logs)
        End While
        odbcDataReader.Close()
        sqlDestCmd.Dispose()
        odbcSrcCmd.Dispose()
        odbcCountCmd.Dispose()

    End Sub

    ''' <summary>
    ''' Fills the six return address fields of one existing document from the current reader row.
    ''' Because the document is fetched with GetDocument and written back with UpdateDocument, only
    ''' the fields copied below are changed. Any log entries added to the shared list are stamped
    ''' with this row's docID and flushed before returning.
    ''' </summary>
    Public Sub ProcessMailback(ByVal odbcDataReader As OdbcDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim docValidator As New DocumentsValidator
        Dim docID As Integer = 0
        ' DocNumber stays "Unknown" in logs when the row fails before the destination document
        ' number is found.
        Dim log As New ConversionStorage.Domain.ConversionLog With {
            .DocNumber = "Unknown",
            .ConversionSection = ConversionSections.Documents.ToString()
        }

        Try
            Dim docImageLink = GetDataField(odbcDataReader, docImageLinkField)
            'Retrieving DocID as Integer
            docID = GetKeyId(conDest, docImageLink)
            ' GetDocNumber and GetDocDepartment run before the docID check, so they are also
            ' called when GetKeyId returned 0.
            Dim docNumber = GetDocNumber(conDest, docID)
            log.DocNumber = docNumber
            Dim deptID = GetDocDepartment(conDest, docID)

            docValidator.setDocNumber(docNumber)

            ' The recording date is always built by parsing DEFAULT_DATE with DATE_FORMAT; it
            ' never comes from the source row. It is set only so the validator has a complete
            ' document.
            Dim rd As Date = ParseDateTime(DEFAULT_DATE, DATE_FORMAT, "FakeDate")

            docValidator.setRecordingDateTime(rd, DATE_TIME_FORMAT, DEFAULT_DATE, logs:=logs, log:=log)

            ' A docID of 0 or less means no destination document matched the image link, so
            ' nothing is updated and an Invalid Entry is logged instead.
            If (docID > 0) Then
                Dim strReturnTo As String = GetDataField(odbcDataReader, returnToField)
                Dim strAdd1 As String = GetDataField(odbcDataReader, returnAdd1Field)
                Dim strAdd2 As String = GetDataField(odbcDataReader, returnAdd2Field)
                Dim strCity As String = GetDataField(odbcDataReader, returnCityField)
                Dim strState As String = GetDataField(odbcDataReader, returnStateField)
                Dim strZip As String = GetDataField(odbcDataReader, returnZipField)

                docValidator.setReturnTo(strReturnTo, logs:=logs, log:=log)
                docValidator.setReturnAdd1(strAdd1, logs:=logs, log:=log)
                docValidator.setReturnAdd2(strAdd2, logs:=logs, log:=log)
                docValidator.setReturnCity(strCity, logs:=logs, log:=log)
                docValidator.setReturnState(strState, logs:=logs, log:=log)
                docValidator.setReturnZip(strZip, logs:=logs, log:=log)

                ' Validate returns the cleaned document. Each setter has already logged its own
                ' issues into logs with this row's log template.
                Dim doc = docValidator.Validate(logs:=logs, log:=log)

                Dim instrumentID As Integer = GetDocInstrumentID(conDest, docID)
                ' The current record is looked up by document number and department rather than by
                ' docID, so GetDocNumber and GetDocDepartment must return values that match an
                ' existing stored document.
                Dim docCurrent = DataController.Documents.GetDocument(docNumber, deptID)

                docCurrent.ReturnTo = doc.ReturnTo
                docCurrent.ReturnAdd1 = doc.ReturnAdd1
                docCurrent.ReturnAdd2 = doc.ReturnAdd2
                docCurrent.ReturnCity = doc.ReturnCity
                docCurrent.ReturnState = doc.ReturnState
                docCurrent.ReturnZip = doc.ReturnZip

                DataController.Documents.UpdateDocument(docCurrent)
            Else
                'No Existing Matching Document
                ConversionLogWriter.logErrorMessages("DocumentID",
                                                     EventType.Invalid_Entry.ToString().Replace("_", " "),
                                                     "Couldn't Find Existing Doc",
                                                     "An Existing Record could not be found to be updated ",
                                                     docImageLink,
                                                     deptID,
                                                     logs,
                                                     log)
            End If

            'Logging Errors
            If logs.Any() Then
                ' Validator and missing-document entries carry no DocID until this point. Each one
                ' is stamped here so the stored log ties back to the destination document.
                For Each l In logs
                    l.DocID = docID
                Next

                DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If
        Catch ex As Exception
            ' Exceptions are written directly here rather than added to the shared list. Entries
            ' this row already added are stored with its docID, so the next row starts empty.
            GlobalMethods.WriteConversionLog(docID, log.DocNumber,
                                             "Mailback Updates",
                                             "", ex.Message,
                                             If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred updating document record",
                                             ConversionSections.Documents.ToString(),
                                             EventType.Exception.ToString)
            ' Entries this row added before the exception are still stored, with docID 0 if the
            ' failure happened before GetKeyId returned.
            For Each l In logs
                l.DocID = docID
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()

        End Try
    End Sub

    ''' <summary>
    ''' Stores a new document and returns its destination ID, or 0 if storing or the ID lookup
    ''' throws. Callers can treat 0 as failure, the same way the Process subs treat a docID of 0 or
    ''' less.
    ''' </summary>
    Function InsertDocRecord(con As SqlClient.SqlConnection, d As ConversionStorage.Domain.Document) As Integer
        Dim docID As Integer
        Try
            DataController.Documents.StoreDocument(d)
            ' The ID is read through GetNewRecordID for the Documents table after the store, so
            ' the two calls must run on the same destination data with no other insert between
            ' them.
            docID = GetNewRecordID(con, "Documents")
        Catch ex As Exception
            ' The log entry uses docID 0 because no ID is known when storing fails; the document
            ' number identifies the record instead.
            WriteConversionLog(0,
                               d.DocNumber,
                               String.Empty,
                               String.Empty,
                               ex.Message,
                               If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                               "Exception occurred writing document record",
                               ConversionSections.Documents.ToString(),
                               EventType.Exception.ToString())

            docID = 0
        End Try
        Return docID

    End Function

    ''' <summary>
    ''' Adds grantor and grantee parties from the real property parties table to existing
    ''' destination documents. Rows are ordered by DocImageLink, and the shared log list plus the
    ''' Status object are handed to each ProcessDocumentParties call.
    ''' </summary>
    Sub ConvertDocumentParties(ByVal conSrc As OdbcConnection, ByVal sqlDestConnection As SqlConnection)

        Dim dt As New DataTable
        Dim sqlDestCmd As New SqlCommand
        Dim odbcDataReader As OdbcDataReader
        Dim strQuery As String
        Dim strSourceTable As String
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim status As Status
        Dim intRows As Integer = 0

        Dim odbcSrcCmd As Object = New OdbcCommand
        Dim odbcCountCmd As Object = New OdbcCommand
        Dim da As Object = New OdbcDataAdapter
        strSourceTable = realProprtyPartiesTable

        odbcSrcCmd.Connection = conSrc
        odbcCountCmd.Connection = conSrc
        sqlDestCmd.Connection = sqlDestConnection

        strQuery = "SELECT * FROM " & strSourceTable & " ORDER BY DocImageLink "
        odbcSrcCmd.CommandText = strQuery
        ' Same choice as in ConvertMailback: a COUNT(*) query, or a full DataTable fill when the
        ' data-table option is on and the app is not network deployed.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Or (Not frmMain.chkDataTable.Checked) Then
            odbcCountCmd.CommandText = "SELECT COUNT(*) FROM " & strSourceTable
            intRows = Val(odbcCountCmd.ExecuteScalar & "")
        Else
            da.SelectCommand = odbcSrcCmd
            da.SelectCommand.CommandTimeout = 0
            da.Fill(dt)
            intRows = dt.Rows.Count
        End If

        status = New Status(intRows)

        odbcDataReader = odbcSrcCmd.executeReader()
        ' As in ConvertMailback, And means one extra row is read, but not processed, when the
        ' cancel box is checked.
        While odbcDataReader.Read And Not frmMain.CheckBoxCancel.Checked
            status.incrementCount()
            ProcessDocumentParties(odbcDataReader, sqlDestConnection, status, logs)
        End While
        odbcDataReader.Close()
        odbcSrcCmd.Dispose()
        odbcCountCmd.Dispose()
        sqlDestCmd.Dispose()
    End Sub

    ''' <summary>
    ''' Builds one Party from the current row and stores it against the document found by
    ''' DocImageLink. Rows whose image link matches no document are skipped without a log entry.
    ''' </summary>
    Sub ProcessDocumentParties(ByVal odbcDataReader As OdbcDataReader, ByVal conDest As SqlConnection, ByVal status As Status, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim partiesValidator As New PartiesValidator
        Dim partyType As PartiesValidator.PartyType
        Dim strDocImageLink As String
        Dim docID As Integer = 0
        Dim log As New ConversionStorage.Domain.ConversionLog With {
            .ConversionSection = ConversionSections.Parties.ToString()
        }

        Try
            strDocImageLink = GetDataField(odbcDataReader, docImageLinkField)
            docID = GetKeyId(conDest, strDocImageLink)

            If docID > 0 Then
                Dim docNumber = GetDocNumber(conDest, docID)
                status.UpdateStatus("Converting parties for doc " & docNumber, False)

                If Not String.IsNullOrEmpty(docNumber) Then
                    log.DocNumber = docNumber
                End If

                ' A party type of "D" marks a grantor. Any other value, including an empty field,
                ' becomes a grantee.
                Dim partyTypeField = GetDataField(odbcDataReader, sPartyTypeField)

                If partyTypeField = "D" Then
                    partyType = PartiesValidator.PartyType.Grantor
                Else
                    partyType = PartiesValidator.PartyType.Grantee
                End If

                'pass it to the validator
                partiesValidator.setPartyName(GetDataField(odbcDataReader, sPartyNameField), True, logs, log)

                ' Sort order continues after the highest existing sort for this document and party
                ' type. For example, if GetPartySort returns 2, the new party gets 3, so repeated
                ' rows for one document keep their source order.
                Dim lastSort = GlobalMethods.GetPartySort(conDest, docID, CInt(partyType))

                partiesValidator.setSortOrder(lastSort + 1)
                partiesValidator.setPartyType(partyType)
                partiesValidator.setDocID(docID)

                Dim party As New Party()
                party = partiesValidator.Validate()

                ' Validate can return Nothing. In that case nothing is stored, and only what
                ' setPartyName logged is kept.
                If Not party Is Nothing Then
                    ConversionStorage.DataController.Parties.StoreParty(party)
                End If
            End If
        Catch ex As Exception
            ' The catch replaces the row's log with a new exception entry but carries over its
            ' DocNumber. InnerException is always left empty here.
            log = New Domain.ConversionLog With {
                .DocID = docID,
                .DocNumber = log.DocNumber,
                .OriginalValue = String.Empty,
                .NewValue = String.Empty,
                .Exception = ex.Message,
                .InnerException = String.Empty,
                .Comment = "Exception occurred writing party record",
                .ConversionSection = ConversionSections.Parties.ToString(),
                .Type = EventType.Exception.ToString
            }
            logs.Add(log)
        End Try

        ' Runs after both the normal path and the catch, so the exception entry and any validator
        ' entries are stored, and the shared list is emptied for the next row.
        If logs.Any() Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Adds parties from the brands name table the same way as ConvertDocumentParties. The row
    ''' count always comes from a full DataTable fill with the default command timeout, and the rows
    ''' are read in no specified order.
    ''' </summary>
    Sub ConvertBrandParties(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        Dim odbcSrcCmd As New OdbcCommand
        odbcSrcCmd.Connection = conSrc
        Dim da As New OdbcDataAdapter
        Dim sqlDestCmd As New SqlCommand
        sqlDestCmd.Connection = conDest

        Dim dt As New DataTable
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim strQuery As String = "SELECT * FROM [Brands_NAMS.TXT]"
        odbcSrcCmd.CommandText = strQuery
        da.SelectCommand = odbcSrcCmd

        da.Fill(dt)

        Dim intRows As Integer = dt.Rows.Count
        Dim status As New Status(intRows)
        Dim odbcDataReader As OdbcDataReader = odbcSrcCmd.ExecuteReader()
        While (odbcDataReader.Read)
            ' Cancel is checked only after Read succeeds. The row just read is then skipped, and
            ' the status shows "Cancelled" before the loop exits.
            If frmMain.CheckBoxCancel.Checked Then
                status.UpdateMessage("Cancelled", True)
                Exit While
            End If
            status.incrementCount()
            ProcessBrandParties(odbcDataReader, conDest, status, logs)
        End While

        odbcDataReader.Close()
        odbcSrcCmd.Dispose()
        sqlDestCmd.Dispose()

    End Sub

    ''' <summary>
    ''' Same steps as ProcessDocumentParties: resolve the document, map "D" to grantor and any other
    ''' value to grantee, append after the last sort order, validate, and store when the result is
    ''' not Nothing.
    ''' </summary>
    Sub ProcessBrandParties(ByVal odbcDataReader As OdbcDataReader, ByVal conDest As SqlConnection, ByVal status As Status, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim partiesValidator As New PartiesValidator
        Dim partyType As PartiesValidator.PartyType
        Dim strDocImageLink As String
        Dim docID As Integer = 0

        Dim log As New ConversionStorage.Domain.ConversionLog With {
            .ConversionSection = ConversionSections.Parties.ToString()
        }

        Try
            strDocImageLink = GetDataField(odbcDataReader, docImageLinkField)
            docID = GetKeyId(conDest, strDocImageLink)

            If docID > 0 Then
                Dim docNumber = GetDocNumber(conDest, docID)

                If Not String.IsNullOrEmpty(docNumber) Then
                    log.DocNumber = docNumber
                End If

                Dim partyTypeField = GetDataField(odbcDataReader, sPartyTypeField)

                If partyTypeField = "D" Then
                    partyType = PartiesValidator.PartyType.Grantor
                Else
                    partyType = PartiesValidator.PartyType.Grantee
                End If

                'pass it to the validator
                partiesValidator.setPartyName(GetDataField(odbcDataReader, sPartyNameField), True, logs, log)

                Dim lastSort = GlobalMethods.GetPartySort(conDest, docID, CInt(partyType))

                partiesValidator.setSortOrder(lastSort + 1)
                partiesValidator.setPartyType(partyType)
                partiesValidator.setDocID(docID)

                Dim party As New Party()
                party = partiesValidator.Validate()

                ' The progress message is updated only after validation, so rows with no matching
                ' document never change the status text.
                status.UpdateStatus("Converting brand parties for doc " & docNumber, False)

                If Not party Is Nothing Then
                    ConversionStorage.DataController.Parties.StoreParty(party)
                End If
            End If
        Catch ex As Exception
            ' As in ProcessDocumentParties, the exception entry replaces the row's log, keeps its
            ' DocNumber, and is added to the shared list that is flushed just below.
            log = New ConversionStorage.Domain.ConversionLog With {
                .DocID = docID,
                .DocNumber = log.DocNumber,
                .OriginalValue = String.Empty,
                .NewValue = String.Empty,
                .Exception = ex.Message,
                .InnerException = String.Empty,
                .Comment = "Exception occurred writing party record",
                .ConversionSection = ConversionSections.Parties.ToString(),
                .Type = EventType.Exception.ToString
            }

            logs.Add(log)
        End Try

        If logs.Any() Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Adds legal description notes from the real property legal table to existing documents. Rows
    ''' are read without ORDER BY, and each ProcessDocumentLegalRecords call keeps its own log list.
    ''' </summary>
    Sub ConvertDocumentLegals(ByVal conSrc As OdbcConnection, ByVal sqlDestConnection As SqlConnection)

        Dim dt As New DataTable
        Dim sqlDestCmd As New SqlCommand
        Dim odbcDataReader As OdbcDataReader
        Dim strSourceTable As String = ""
        Dim strQuery As String
        Dim status As Status
        Dim intRows As Integer = 0

        Dim odbcSrcCmd As Object = New OdbcCommand
        Dim odbcCountCmd As Object = New OdbcCommand

        Dim da As Object = New OdbcDataAdapter
        strSourceTable = realPropertyLegalTable

        odbcSrcCmd.Connection = conSrc
        odbcCountCmd.Connection = conSrc
        sqlDestCmd.Connection = sqlDestConnection

        strQuery = "SELECT * FROM " & strSourceTable
        odbcSrcCmd.CommandText = strQuery

        ' Same count choice as the other Convert subs.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Or (Not frmMain.chkDataTable.Checked) Then
            odbcCountCmd.CommandText = "SELECT COUNT(*) FROM " & strSourceTable
            intRows = Val(odbcCountCmd.ExecuteScalar & "")
        Else
            da.SelectCommand = odbcSrcCmd
            da.SelectCommand.CommandTimeout = 0
            da.Fill(dt)
            intRows = dt.Rows.Count
        End If

        status = New Status(intRows)

        odbcDataReader = odbcSrcCmd.executeReader()
        ' And evaluates both sides, so one extra row is read, but not processed, on cancel.
        While odbcDataReader.Read And Not frmMain.CheckBoxCancel.Checked
            status.incrementCount()
            ProcessDocumentLegalRecords(odbcDataReader, sqlDestConnection, status)
        End While
        odbcDataReader.Close()
        odbcSrcCmd.Dispose()
        odbcCountCmd.Dispose()
        sqlDestCmd.Dispose()
    End Sub

    ''' <summary>
    ''' Stores one legal record per source row that has notes and a matching destination document.
    ''' Rows with empty notes are skipped before the image link is read, and no log entry is written
    ''' for them.
    ''' </summary>
    Public Sub ProcessDocumentLegalRecords(ByVal odbcDataReader As OdbcDataReader, ByVal conDest As SqlConnection, ByVal status As Status)

        Dim legalsValidator As New LegalsValidator
        Dim strNotes As String
        Dim docImageLink As String
        Dim docID As Integer = 0
        Dim convWriterDoc As New ConversionLogWriter(GlobalMethods.ConversionSections.Documents)
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim log As New ConversionStorage.Domain.ConversionLog With {
            .ConversionSection = ConversionSections.Legals.ToString()
        }
        ' Kept outside the Try so the exception log can report the number; it stays empty if the
        ' failure happens before GetDocNumber returns.
        Dim docNumber As String = String.Empty

        Try
            strNotes = GetDataField(odbcDataReader, legalNotesField)

            If Not String.IsNullOrEmpty(strNotes) Then
                docImageLink = GetDataField(odbcDataReader, docImageLinkField)
                docID = GetKeyId(conDest, docImageLink)

                If docID > 0 Then
                    docNumber = GetDocNumber(conDest, docID)

                    If Not String.IsNullOrEmpty(docNumber) Then
                        log.DocNumber = docNumber
                    End If

                    'pass it to the validator
                    legalsValidator.setDocID(docID)
                    legalsValidator.setNotes(strNotes)

                    ' Each new legal is placed after the highest existing legal sort for the
                    ' document, so several rows for one document are numbered 1, 2, 3 in read
                    ' order.
                    Dim lastSort = GlobalMethods.getLegalSort(conDest, docID)
                    legalsValidator.setLegalSort(lastSort + 1)
                    Dim legal = legalsValidator.Validate()

                    status.UpdateStatus("Converting legals for doc " & docNumber, False)
                    DataController.legals.StoreLegal(legal)
                End If
            End If

        Catch ex As Exception
            ' Exceptions are written through LogException with the docID and docNumber known so
            ' far, not added to the local log list.
            ConversionLogWriter.LogException(docID, docNumber, GlobalMethods.ConversionSections.Legals,
                                             "Exception occurred while writing legal record", ex,
                                             GlobalMethods.EventType.Exception)
        End Try

        ' The log list is created fresh for each call, so it is flushed here rather than shared
        ' across rows.
        If logs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub

#End Region

End Module
