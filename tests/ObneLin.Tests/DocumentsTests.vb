''' <summary>
''' Exercises the Real Property documents section in add and update mode. It also calls the Cleaner,
''' FixDocumentNumbers and DocumentsValidator members directly. Convert seeds department 4 and the
''' DEED instrument, writes the DOCS export under the shared header, picks add or update mode, runs
''' the section and asserts that it finished. Text flattens query results so that whole rows compare
''' as strings. The section tests check each document with its instrument link, conversion key,
''' event, receipt rows and conversion logs.
''' </summary>
Public Class DocumentsTests

    Private Const Header As String = "DocNumber,DocType,RecordDate,RecordTime,InstrumentDate,Book,Volume,Page,PageLetter,NumPages,Remark,Consideration,Fee1,Fee2,Fee3,Fee4,Fee5,DocImageLink,ImageExists"
    Private Shared ReadOnly Seed As String() = {"INSERT INTO Departments (DepartmentID, Name) VALUES (4, 'Real Property')",
        "INSERT INTO Instruments (InstrumentID, InstrumentName, Code) VALUES (1, 'DEED', 'DEED')"}

    ''' <summary>Runs the Real Property documents section on the export rows, in add mode unless update is set.</summary>
    Private Shared Function Convert(ByVal seedRows As String(), ByVal update As Boolean, ByVal ParamArray rows() As String) As Conversion
        Dim conversion As New Conversion(Seed.Concat(seedRows).ToArray())
        conversion.Export("Real Property_DOCS.TXT", {Header}.Concat(rows).ToArray())
        conversion.Form.radUpdateDocs.Checked = update
        ' If the run fails, the caller's Using never receives the conversion. It is disposed here,
        ' which kills the database process and deletes the temporary folder, before the exception
        ' is rethrown.
        Try
            Assert.Contains(conversion.Run("Real Property documents"), Function(line) line.EndsWith("Real Property documents finished"))
        Catch
            conversion.Dispose()
            Throw
        End Try
        Return conversion
    End Function

    ''' <summary>The query's rows as "a,b,c" lines; dates as yyyy-MM-dd HH:mm, NULL as "-".</summary>
    Private Shared Function Text(ByVal conversion As Conversion, ByVal sql As String) As String()
        ' NULL becomes "-" so that missing values stay distinct from empty strings. Dates use one
        ' fixed pattern, so comparisons do not depend on culture.
        Return conversion.Rows(sql).Select(Function(row) String.Join(",", row.ItemArray.Select(
            Function(v) If(IsDBNull(v), "-", If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm"), CStr(v)))))).ToArray()
    End Function

    <Fact>
    Public Sub AddModeWritesTheDocumentItsInstrumentKeyEventAndReceipt()
        ' Fee1 10 plus Fee2 2.5 gives FilingFee 12.50. That amount becomes receipt CO000001, dated
        ' at the record time, with one receipt item and one transaction.
        Using conversion = Convert({}, False, "12345,DEED,20010315,0930,20010301,00012,00034,00045,A,3,first remark,1500.50,10,2.5,,,,L1,Y")
            ' The code stores the Volume field as Book and the Book field as Volume.
            Assert.Equal({"4,12345,2001-03-15 09:30,2001-03-01 00:00,34,12,45A,3,first remark,1500.50,12.50,1"},
                         Text(conversion, "SELECT DepartmentID, DocNumber, RecordDateTime, DocumentDate, Book, Volume, Page, Pages, Notes, Consideration, FilingFee, ReceiptID FROM Documents"))
            Assert.Equal({"1,1"}, Text(conversion, "SELECT DocID, InstrumentId FROM DocumentInstruments"))
            Assert.Equal({"L1,1,4"}, Text(conversion, "SELECT DocumentID, DocID, Department FROM ConversionKeys"))
            Assert.Equal({"1,12345,1"}, Text(conversion, "SELECT DocID, DocNumber, EventType FROM EventLogs"))
            Assert.Equal({"1,CO000001,2001-03-15 09:30,12.50"}, Text(conversion, "SELECT ReceiptID, ReceiptNumber, ReceiptDateTime, Amount FROM Receipts"))
            Assert.Equal({"1,1,1,4,12.50"}, Text(conversion, "SELECT ReceiptID, DocID, InstrumentID, DepartmentID, Amount FROM ReceiptItems"))
            Assert.Equal({"1,1,12.50"}, Text(conversion, "SELECT ReceiptID, DocID, Amount FROM Transactions"))
            Assert.Empty(conversion.Rows("SELECT * FROM ConversionLogs"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateModeChangesTheStoredDocumentItsInstrumentAndFees()
        Dim stored = {"INSERT INTO Instruments (InstrumentID, InstrumentName, Code) VALUES (2, 'LIEN', 'LIEN')",
            "INSERT INTO Documents (DepartmentID, DocNumber, Book, Notes, Pages, FilingFee, ReceiptID) VALUES (4, '500', 'B', 'old', 1, 5, 1)",
            "INSERT INTO DocumentInstruments (DocID, InstrumentId) VALUES (1, 1)",
            "INSERT INTO Receipts (ReceiptNumber, Amount) VALUES ('CO000001', 5)",
            "INSERT INTO ReceiptItems (ReceiptID, DocID, InstrumentID, DepartmentID, Amount) VALUES (1, 1, 1, 4, 5)",
            "INSERT INTO Transactions (ReceiptID, DocID, Amount) VALUES (1, 1, 5)"}
        ' Row 600 matches no stored number, and only one document remains afterwards, so update
        ' mode adds nothing for it.
        Using conversion = Convert(stored, True, "500,LIEN,20010315,0930,20010301,00012,00034,00045,,3,new remark,100,4,3,,,,L1,Y",
                                   "600,DEED,20010316,,,,,,,1,,,,,,,,L2,N")
            ' Fees 4 plus 3 replace the stored 5 with 7.00, and ReceiptID stays 1. The stored Book
            ' value B is overwritten by the swapped Volume 34.
            Assert.Equal({"1,500,2001-03-15 09:30,2001-03-01 00:00,34,12,45,3,new remark,100.00,7.00,1"},
                         Text(conversion, "SELECT DocID, DocNumber, RecordDateTime, DocumentDate, Book, Volume, Page, Pages, Notes, Consideration, FilingFee, ReceiptID FROM Documents"))
            ' The instrument link moves from DEED to LIEN. A single receipt item and a single
            ' transaction remain, now carrying LIEN and 7.00.
            Assert.Equal({"1,2"}, Text(conversion, "SELECT DocID, InstrumentId FROM DocumentInstruments"))
            Assert.Equal({"2,7.00"}, Text(conversion, "SELECT InstrumentID, Amount FROM ReceiptItems"))
            Assert.Equal({"7.00"}, Text(conversion, "SELECT Amount FROM Transactions"))
            Assert.Empty(conversion.Rows("SELECT * FROM ConversionLogs"))
        End Using
    End Sub

    <Fact>
    Public Sub AStoredNumberGetsTheNextFreeLetterAndIsLogged()
        ' The stored 12345 pushes the first new row to 12345A. The second new row finds A taken
        ' and gets 12345B.
        Using conversion = Convert({"INSERT INTO Documents (DepartmentID, DocNumber) VALUES (4, '12345')"}, False,
                                   "12345,DEED,20010315,,,,,,,1,,,,,,,,L1,N", "12345,DEED,20010316,,,,,,,1,,,,,,,,L2,N")
            Assert.Equal({"1,12345", "2,12345A", "3,12345B"}, Text(conversion, "SELECT DocID, DocNumber FROM Documents ORDER BY DocID"))
            Assert.Equal({"2,12345A,12345,12345A,Duplicate_Doc_Numbers", "3,12345B,12345,12345B,Duplicate_Doc_Numbers"},
                         Text(conversion, "SELECT DocID, DocNumber, OriginalValue, NewValue, Type FROM ConversionLogs ORDER BY ID"))
        End Using
    End Sub

    <Fact>
    Public Sub PaidRowsGetReceiptsInTurnWithTheirInstrumentAndUnknownTypesAreAdded()
        ' Row 2's fees are all zero. Row 3 has the unknown type Virtual Book and fees totalling
        ' 1+1+1+1+1.5 = 5.5.
        Using conversion = Convert({}, False, "1,DEED,20010315,,,,,,,1,,,5,,,,,L1,N", "2,DEED,20010316,,,,,,,1,,,0,0,,,,L2,N",
                                   "3,Virtual Book,20010317,,,,,,,1,,,1,1,1,1,1.5,L3,N")
            ' The unknown DocType is added as a new instrument, upper-cased with RP appended.
            Assert.Equal({"1,DEED", "2,VIRTUAL BOOK RP"}, Text(conversion, "SELECT InstrumentID, InstrumentName FROM Instruments ORDER BY InstrumentID"))
            ' Row 2 keeps ReceiptID 0. Receipt numbers count only paid rows, so row 3's 5.50 gets
            ' CO000002.
            Assert.Equal({"1,1,5.00", "2,0,0.00", "3,2,5.50"}, Text(conversion, "SELECT DocID, ReceiptID, FilingFee FROM Documents ORDER BY DocID"))
            Assert.Equal({"1,1", "2,1", "3,2"}, Text(conversion, "SELECT DocID, InstrumentId FROM DocumentInstruments ORDER BY DocID"))
            Assert.Equal({"1,CO000001,5.00", "2,CO000002,5.50"}, Text(conversion, "SELECT ReceiptID, ReceiptNumber, Amount FROM Receipts ORDER BY ReceiptID"))
            Assert.Equal({"1,1,1,5.00", "2,3,2,5.50"}, Text(conversion, "SELECT ReceiptID, DocID, InstrumentID, Amount FROM ReceiptItems ORDER BY ReceiptID"))
            Assert.Equal({"1,1,5.00", "2,3,5.50"}, Text(conversion, "SELECT ReceiptID, DocID, Amount FROM Transactions ORDER BY ReceiptID"))
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableDatesAndNumbersAreLoggedAndTheRowConvertedWithDefaults()
        Using conversion = Convert({}, False, "7,DEED,2001x,0930,bad,,,,,x,,y,z,2,,,,L1,N", "8,DEED,20010316,,00000000,,,,,,,,,,,,,L2,N")
            ' Unreadable numbers become 0, but the readable Fee2 still counts, giving FilingFee
            ' 2.00. Row 8's all-zero date becomes NULL.
            Assert.Equal({"7,1800-01-01 00:00,-,0,0.00,2.00", "8,2001-03-16 00:00,-,0,0.00,0.00"},
                         Text(conversion, "SELECT DocNumber, RecordDateTime, DocumentDate, Pages, Consideration, FilingFee FROM Documents ORDER BY DocNumber"))
            ' The bad record date is logged twice: once as the raw date and time with an empty
            ' result, then as the 1800-01-01 default it receives. The later entries show fees are
            ' checked before consideration, and consideration before pages.
            Assert.Equal({"2001x 0930,,Invalid_Entry", ",18000101 0000,Invalid_Entry", "bad,,Invalid_Entry", "z,0,Invalid_Entry",
                          "y,0,Invalid_Entry", "x,0,Invalid_Entry"},
                         Text(conversion, "SELECT OriginalValue, NewValue, Type FROM ConversionLogs WHERE DocNumber = '7' ORDER BY ID"))
            ' An all-zero instrument date and empty fields are not treated as errors, so row 8
            ' logs nothing.
            Assert.Empty(conversion.Rows("SELECT * FROM ConversionLogs WHERE DocNumber = '8'"))
        End Using
    End Sub

    <Fact>
    Public Sub CleanerFixDocumentNumbersAndValidatorsCorrectAndLog()
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim template As New ConversionStorage.Domain.ConversionLog With {.DocNumber = "9", .ConversionSection = "Documents"}
        ' The tab becomes a space and the edge whitespace goes. This change is logged, while
        ' trimming plain spaces in the next call is not. Nothing yields an empty string without a
        ' log.
        Assert.Equal("A B", ObneLin.Cleaner.cleanText(" A" & vbTab & "B" & vbLf, logs, template))
        Assert.Equal("AB", ObneLin.Cleaner.cleanText(" AB ", logs, template))
        Assert.Equal("", ObneLin.Cleaner.cleanText(Nothing, logs, template))
        ' FixDocumentNumbers turns 1234LL into 1234.5 and leaves 1234, a lone L and an empty
        ' string unchanged.
        Assert.Equal({"1234.5", "1234", "L", ""}, {"1234LL", "1234", "L", ""}.Select(AddressOf ObneLin.FixDocumentNumbers))

        Dim validator As New ObneLin.DocumentsValidator
        ' setDocNumber takes no log list, so its cut to 50 characters is logged only when Validate
        ' runs. That is why it comes last in logs.
        validator.setDocNumber(New String("1"c, 55))
        validator.setPage(New String("2"c, 22), logs, template)
        ' Date.MinValue is replaced by the default 1800-01-01, logged with an empty original
        ' value.
        validator.setRecordingDateTime(Date.MinValue, ObneLin.DATE_TIME_FORMAT, ObneLin.DEFAULT_DATE, True, logs, template)
        Dim document = validator.Validate(logs, template)
        Assert.Equal({New String("1"c, 50), New String("2"c, 20), "1800-01-01"},
                     {document.DocNumber, document.Page, document.RecordDateTime.ToString("yyyy-MM-dd")})
        Assert.Equal({" A" & vbTab & "B" & vbLf, New String("2"c, 22), "", New String("1"c, 55)}, logs.Select(Function(log) log.OriginalValue))
        Assert.Equal({"A B", New String("2"c, 20), "18000101 0000", New String("1"c, 50)}, logs.Select(Function(log) log.NewValue))
        ' Every entry copies DocNumber and section from the template and gets the type
        ' Invalid_Entry.
        Assert.All(logs, Sub(log) Assert.Equal({"9", "Documents", "Invalid_Entry"}, {log.DocNumber, log.ConversionSection, log.Type}))
    End Sub

End Class
