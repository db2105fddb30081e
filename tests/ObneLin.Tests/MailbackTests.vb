''' <summary>
''' Checks the Mailback section, which finds a document through the image link in a mailback export
''' and fills its return-address columns. The first test builds the document with the Real Property
''' documents section and compares every column before and after. The second seeds the document
''' directly and adds a link that no document has.
''' </summary>
Public Class MailbackTests

    <Fact>
    Public Sub TheDocumentFoundByItsImageLinkGetsTheReturnAddressAndKeepsTheRest()
        Using conversion As New Conversion("INSERT INTO Departments VALUES (4, 'Land Records')")
            conversion.Export("Real Property_DOCS.TXT", "DocNumber,DocType,RecordDate,RecordTime,InstrumentDate,Book,Volume,Page,NumPages,Remark,Consideration,Fee1,DocImageLink",
                              "100,DEED,19850307,0930,19850301,7,8,9,3,OLD REMARK,1000,12.50,19850012")
            conversion.Export("Real Property_MBKS.TXT", "DocImageLink,DocNumber,ReturnName,Address1,Address2,City,State,Zip",
                              "19850012,100,JOHN SMITH,1 MAIN ST,APT 2,SPRINGFIELD,TX,75001")
            ' Mailback updates an existing document, so the documents section runs first to create
            ' one.
            conversion.Run("Real Property documents")
            Dim before = conversion.Rows("SELECT * FROM Documents").Single().ItemArray
            Dim log = conversion.Run("Mailback")
            Assert.Contains(log, Function(line) line.EndsWith("Mailback finished"))
            Dim after = conversion.Rows("SELECT * FROM Documents").Single()
            Dim returnFields = {"ReturnTo", "ReturnAdd1", "ReturnAdd2", "ReturnCity", "ReturnState", "ReturnZip"}
            Assert.Equal({"JOHN SMITH", "1 MAIN ST", "APT 2", "SPRINGFIELD", "TX", "75001"}, returnFields.Select(Function(field) CStr(after(field))))
            ' Every column outside the six return fields must equal its value from before the
            ' Mailback run.
            For Each column As DataColumn In after.Table.Columns
                If Not returnFields.Contains(column.ColumnName) Then Assert.Equal(before(column.Ordinal), after(column))
            Next
            ' Fee1 of 12.50 lands in FilingFee.
            Assert.Equal(12.5D, CDec(after("FilingFee")))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownImageLinkIsLoggedByMailbackAndSkippedByPartiesAndLegals()
        Using conversion As New Conversion("INSERT INTO Departments VALUES (4, 'Land Records')",
                                           "INSERT INTO Documents (DepartmentID, DocNumber, RecordDateTime) VALUES (4, '100', '1985-03-07 09:30:00')",
                                           "INSERT INTO ConversionKeys (DocID, DocumentID, Department) VALUES (1, '19850012', '4')")
            ' 0000GONE matches no key, while 19850012 is tied to DocID 1 by the seeded
            ' ConversionKeys row.
            conversion.Export("Real Property_MBKS.TXT", "DocImageLink,DocNumber,ReturnName", "0000GONE,999,GHOST", "19850012,100,JOHN SMITH")
            conversion.Export("Real Property_NAMS.TXT", "DocImageLink,PartyType,PartyName", "0000GONE,D,GHOST")
            conversion.Export("Real Property_PRPG.TXT", "DocImageLink,PropertyDescription", "0000GONE,GHOST LOT")
            Dim log = conversion.Run("Mailback", "Document parties", "Document legals")
            Assert.Equal(3, log.Count(Function(line) line.EndsWith(" finished")))
            ' Single proves there is only one log row: Mailback logs the unknown link, and the
            ' parties and legals sections skip it without logging.
            Dim entry = conversion.Rows("SELECT * FROM ConversionLogs").Single()
            Assert.Equal({"Couldn't Find Existing Doc", "0000GONE"}, {entry("Exception"), entry("OriginalValue")})
            Assert.Equal("JOHN SMITH", conversion.Rows("SELECT ReturnTo FROM Documents").Single()(0))
            ' The GHOST party and lot must not be written.
            Assert.Empty(conversion.Rows("SELECT * FROM Parties"))
            Assert.Empty(conversion.Rows("SELECT * FROM Legals"))
        End Using
    End Sub

End Class
