''' <summary>
''' The helpers that read or write the records database through the caller's open connection, and
''' the two that merge a newly validated document onto the stored one in update mode.
''' </summary>
Partial Module GlobalMethods

    ''' <summary>
    ''' A command for the statement, whose parameters are named @p0, @p1… in the order of values.
    ''' </summary>
    Private Function DestCommand(ByVal con As SqlClient.SqlConnection, ByVal sql As String, ByVal values() As Object) As SqlClient.SqlCommand
        Dim cmd As New SqlClient.SqlCommand(sql, con)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, ConversionStorage.DBUtil.ToDbValue(values(i)))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Runs the query and returns its first value, or Nothing when there is no row or the value is
    ''' NULL.
    ''' </summary>
    Private Function DestScalar(ByVal con As SqlClient.SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cmd As SqlClient.SqlCommand = DestCommand(con, sql, values)
            Dim result As Object = cmd.ExecuteScalar()
            Return If(IsDBNull(result), Nothing, result)
        End Using
    End Function

    ''' <summary>
    ''' Runs the query and returns its first value as a whole number, 0 when there is no row or the
    ''' value is NULL.
    ''' </summary>
    Private Function DestInteger(ByVal con As SqlClient.SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Return CInt(Val(DestScalar(con, sql, values) & ""))
    End Function

    ''' <summary>
    ''' Runs the statement.
    ''' </summary>
    Private Sub DestNonQuery(ByVal con As SqlClient.SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object)
        Using cmd As SqlClient.SqlCommand = DestCommand(con, sql, values)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The identity last given in the table, by any connection, so it can follow a store made by
    ''' the DataController on its own connection. 0 when there is none.
    ''' </summary>
    Public Function GetNewRecordID(ByVal con As SqlClient.SqlConnection, ByVal tableName As String) As Integer
        Return DestInteger(con, "SELECT IDENT_CURRENT('" & tableName & "')")
    End Function

    ''' <summary>The department's ID by its name, 0 when unknown.</summary>
    Public Function GetDepartmentID(ByVal con As SqlClient.SqlConnection, ByVal departmentName As String) As Integer
        Return DestInteger(con, "SELECT DepartmentID FROM Departments WHERE Name = @p0", departmentName)
    End Function

    ''' <summary>The DocID stored with the source image link in ConversionKeys, 0 when none.</summary>
    Public Function GetKeyId(ByVal con As SqlClient.SqlConnection, ByVal imageLink As String) As Integer
        Return DestInteger(con, "SELECT DocID FROM ConversionKeys WHERE DocumentID = @p0", imageLink)
    End Function

    ''' <summary>The document's number, "" when there is no such document.</summary>
    Public Function GetDocNumber(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer) As String
        Return DestScalar(con, "SELECT DocNumber FROM Documents WHERE DocID = @p0", docID) & ""
    End Function

    ''' <summary>The document's DepartmentID, 0 when there is no such document.</summary>
    Public Function GetDocDepartment(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer) As Integer
        Return DestInteger(con, "SELECT DepartmentID FROM Documents WHERE DocID = @p0", docID)
    End Function

    ''' <summary>The DocID of that number in that department, 0 when the number is free.</summary>
    Public Function GetDocID(ByVal con As SqlClient.SqlConnection, ByVal docNumber As String, ByVal departmentID As Integer) As Integer
        Return DestInteger(con, "SELECT DocID FROM Documents WHERE DocNumber = @p0 AND DepartmentID = @p1", docNumber, departmentID)
    End Function

    ''' <summary>The instrument's ID by its name, 0 when unknown.</summary>
    Public Function GetInstID(ByVal con As SqlClient.SqlConnection, ByVal instrumentName As String) As Integer
        Return DestInteger(con, "SELECT InstrumentID FROM Instruments WHERE InstrumentName = @p0", instrumentName)
    End Function

    ''' <summary>The ID of the document's DocumentInstruments row (not the InstrumentID), 0 when none.</summary>
    Public Function GetDocInstrumentID(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer) As Integer
        Return DestInteger(con, "SELECT DocInstrumentID FROM DocumentInstruments WHERE DocID = @p0", docID)
    End Function

    ''' <summary>The number of receipts stored.</summary>
    Public Function GetReceiptCount(ByVal con As SqlClient.SqlConnection) As Integer
        Return DestInteger(con, "SELECT COUNT(*) FROM Receipts")
    End Function

    ''' <summary>
    ''' The highest SortOrder of the document's parties of that type, 0 when none. Callers pass the
    ''' type as a number or as numeric text (GrantorPartyType).
    ''' </summary>
    Public Function GetPartySort(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer, ByVal partyType As Integer) As Integer
        Return DestInteger(con, "SELECT COALESCE(MAX(SortOrder), 0) FROM Parties WHERE DocumentID = @p0 AND PartyType = @p1", docID, partyType)
    End Function

    ''' <summary>The highest LegalSort of the document's legals, 0 when none.</summary>
    Public Function getLegalSort(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer) As Integer
        Return DestInteger(con, "SELECT COALESCE(MAX(LegalSort), 0) FROM Legals WHERE DocID = @p0", docID)
    End Function

    ''' <summary>The state's ID by its name, 0 when unknown.</summary>
    Public Function GetStateID(ByVal con As SqlClient.SqlConnection, ByVal stateName As String) As Integer
        Return DestInteger(con, "SELECT StateID FROM States WHERE Name = @p0", stateName)
    End Function

    ''' <summary>The department's name, "" when unknown.</summary>
    Public Function GetDeptName(ByVal con As SqlClient.SqlConnection, ByVal departmentID As Integer) As String
        Return DestScalar(con, "SELECT Name FROM Departments WHERE DepartmentID = @p0", departmentID) & ""
    End Function

    ''' <summary>The document's recording date and time; an unset Date when it has none.</summary>
    Public Function GetRecordDate(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer) As Date
        Return CDate(If(DestScalar(con, "SELECT RecordDateTime FROM Documents WHERE DocID = @p0", docID), Date.MinValue))
    End Function

    ''' <summary>Whether an image of that page is already stored for the document.</summary>
    Public Function ImageExists(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer, ByVal pageNumber As Integer) As Boolean
        Return Val(DestScalar(con, "SELECT COUNT(*) FROM Images WHERE DocID = @p0 AND PageNumber = @p1", docID, pageNumber) & "") > 0
    End Function

    ''' <summary>The number of images stored for the document.</summary>
    Public Function GetDocPages(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer) As Integer
        Return DestInteger(con, "SELECT COUNT(*) FROM Images WHERE DocID = @p0", docID)
    End Function

    ''' <summary>Sets the document's page count.</summary>
    Public Sub UpdateDocPages(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer, ByVal pages As Integer)
        DestNonQuery(con, "UPDATE Documents SET Pages = @p0 WHERE DocID = @p1", pages, docID)
    End Sub

    ''' <summary>The custom field group's ID by its name, 0 when unknown.</summary>
    Public Function GetCustomeFieldGroupID(ByVal con As SqlClient.SqlConnection, ByVal groupName As String) As Integer
        Return DestInteger(con, "SELECT GroupID FROM CustomFieldGroups WHERE Name = @p0", groupName)
    End Function

    ''' <summary>The ID of the group's custom field of that name, 0 when unknown.</summary>
    Public Function GetCustomFieldID(ByVal con As SqlClient.SqlConnection, ByVal groupID As Integer, ByVal fieldName As String) As Integer
        Return DestInteger(con, "SELECT FieldID FROM CustomFields WHERE GroupID = @p0 AND Name = @p1", groupID, fieldName)
    End Function

    ''' <summary>The ID of the Book Vault folder of that name under the parent (0 = root), 0 when missing.</summary>
    Public Function GetBookVaultFolderID(ByVal con As SqlClient.SqlConnection, ByVal name As String, Optional ByVal parentID As Integer = 0) As Integer
        Return DestInteger(con, "SELECT ID FROM BookVault WHERE Name = @p0 AND ParentID = @p1", name, parentID)
    End Function

    ''' <summary>The ID of the Historical Index folder of that name under the parent (0 = root), 0 when missing.</summary>
    Public Function GetHistoricalFolderID(ByVal con As SqlClient.SqlConnection, ByVal name As String, Optional ByVal parentID As Integer = 0) As Integer
        Return DestInteger(con, "SELECT ID FROM HistoricalIndexListings WHERE Name = @p0 AND ParentID = @p1", name, parentID)
    End Function

    ''' <summary>Writes an EventLogs row for the document (callers pass EventType.Recorded = 1 and 0).</summary>
    Public Sub InsertEventLogs(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer, ByVal docNumber As String, ByVal eventType As Integer, ByVal userID As Integer)
        DestNonQuery(con, "INSERT INTO EventLogs (DocID, DocNumber, EventType, UserID) VALUES (@p0, @p1, @p2, @p3)", docID, docNumber, eventType, userID)
    End Sub

    ''' <summary>Writes the document's fee as a ReceiptItems row and a Transactions row of the receipt.</summary>
    Public Sub InsertFees(ByVal con As SqlClient.SqlConnection, ByVal receiptID As Integer, ByVal docId As Integer, ByVal instrumentId As Integer, ByVal departmentID As Integer, ByVal amount As Decimal)
        DestNonQuery(con, "INSERT INTO ReceiptItems (ReceiptID, DocID, InstrumentID, DepartmentID, Amount) VALUES (@p0, @p1, @p2, @p3, @p4)", receiptID, docId, instrumentId, departmentID, amount)
        DestNonQuery(con, "INSERT INTO Transactions (ReceiptID, DocID, Amount) VALUES (@p0, @p1, @p2)", receiptID, docId, amount)
    End Sub

    ''' <summary>Sets the instrument and amount of the document's ReceiptItems rows of the receipt.</summary>
    Public Sub UpdateConvertedReceiptItems(ByVal con As SqlClient.SqlConnection, ByVal docId As Integer, ByVal receiptID As Integer, ByVal instrumentId As Integer, ByVal amount As Decimal)
        DestNonQuery(con, "UPDATE ReceiptItems SET InstrumentID = @p0, Amount = @p1 WHERE DocID = @p2 AND ReceiptID = @p3", instrumentId, amount, docId, receiptID)
    End Sub

    ''' <summary>Sets the amount of the document's Transactions rows of the receipt.</summary>
    Public Sub UpdateConvertedTransactions(ByVal con As SqlClient.SqlConnection, ByVal docId As Integer, ByVal receiptID As Integer, ByVal amount As Decimal)
        DestNonQuery(con, "UPDATE Transactions SET Amount = @p0 WHERE DocID = @p1 AND ReceiptID = @p2", amount, docId, receiptID)
    End Sub

    ''' <summary>
    ''' Copies the newly validated fields onto the stored document. The stored DocID and return
    ''' address stay, and so does its ReceiptID when the new one is 0.
    ''' </summary>
    Public Function UpdateExistingDocFields(ByVal doc As Document, ByVal newDoc As Document) As Document
        doc.DepartmentID = newDoc.DepartmentID
        doc.DocNumber = newDoc.DocNumber
        doc.RecordDateTime = newDoc.RecordDateTime
        doc.DocumentDate = newDoc.DocumentDate
        doc.Notes = newDoc.Notes
        doc.Book = newDoc.Book
        doc.Volume = newDoc.Volume
        doc.Page = newDoc.Page
        doc.Pages = newDoc.Pages
        doc.FilingFee = newDoc.FilingFee
        doc.Consideration = newDoc.Consideration
        If newDoc.ReceiptID <> 0 Then doc.ReceiptID = newDoc.ReceiptID
        Return doc
    End Function

    ''' <summary>
    ''' Copies the newly validated instrument onto the stored DocumentInstruments row, keeping its
    ''' ID and DocID.
    ''' </summary>
    Public Function UpdateExistingDocInstrumentFields(ByVal stored As DocumentInstrument, ByVal newOne As DocumentInstrument) As DocumentInstrument
        stored.InstrumentId = newOne.InstrumentId
        Return stored
    End Function

End Module
