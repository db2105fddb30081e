''' <summary>
''' Checks how the Document parties and Document legals sections number their rows. Names are
''' numbered per document and party type, descriptions per document, and each continues past numbers
''' already stored. The first test creates documents through the Real Property documents section.
''' The second seeds documents and keys directly and runs only the two child sections.
''' </summary>
Public Class DocumentPartiesTests

    <Fact>
    Public Sub EachNameBecomesAGrantorOrGranteeNumberedPerDocumentAndType()
        Using conversion As New Conversion("INSERT INTO Departments VALUES (4, 'Land Records')")
            conversion.Export("Real Property_DOCS.TXT", "DocNumber,DocType,RecordDate,DocImageLink", "100,DEED,19850307,19850012", "101,DEED,19850308,19850013")
            ' Type D becomes 1, while E and a blank type become 2. SMITH MARY is the second type-1
            ' name of document 100, so its sort is 2.
            conversion.Export("Real Property_NAMS.TXT", "DocImageLink,PartyType,PartyName",
                              "19850012,D,SMITH JOHN", "19850013,,ROE RICK", "19850012,E,DOE JANE", "19850012,D,SMITH MARY")
            Dim log = conversion.Run("Real Property documents", "Document parties")
            Assert.Contains(log, Function(line) line.EndsWith("Document parties finished"))
            Dim parties = conversion.Rows("SELECT d.DocNumber, p.PartyName, p.PartyType, p.SortOrder FROM Parties p JOIN Documents d ON d.DocID = p.DocumentID ORDER BY p.ID")
            Assert.Equal({"100 SMITH JOHN 1 1", "100 DOE JANE 2 1", "100 SMITH MARY 1 2", "101 ROE RICK 2 1"},
                         parties.Select(Function(row) String.Join(" ", row.ItemArray)))
        End Using
    End Sub

    <Fact>
    Public Sub PartiesAndLegalsAreNumberedAfterThoseAlreadyStored()
        ' The seeded documents take identity IDs 1 and 2, which the ConversionKeys rows point to.
        ' Document 1 already holds type-1 sorts 1 and 2, a type-2 sort of 5 and legal sort 3.
        Using conversion As New Conversion("INSERT INTO Documents (DepartmentID, DocNumber) VALUES (4, '100')",
                                           "INSERT INTO Documents (DepartmentID, DocNumber) VALUES (4, '101')",
                                           "INSERT INTO ConversionKeys (DocID, DocumentID) VALUES (1, '19850012')",
                                           "INSERT INTO ConversionKeys (DocID, DocumentID) VALUES (2, '19850013')",
                                           "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (1, 'OLD A', 1, 1)",
                                           "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (1, 'OLD B', 1, 2)",
                                           "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (1, 'OLD C', 2, 5)",
                                           "INSERT INTO Legals (DocID, Notes, LegalSort) VALUES (1, 'OLD LOT', 3)")
            conversion.Export("Real Property_NAMS.TXT", "DocImageLink,PartyType,PartyName", "19850012,D,NEW A", "19850012,E,NEW C", "19850013,D,NEW D")
            conversion.Export("Real Property_PRPG.TXT", "DocImageLink,PropertyDescription", "19850012,LOT 1", "19850013,LOT 2")
            conversion.Run("Document parties", "Document legals")
            ' Numbering continues from the stored maximum, not the count: NEW C gets 6 after sort
            ' 5, though only one type-2 party existed. Document 2 starts at 1.
            Assert.Equal({"1 NEW A 1 3", "1 NEW C 2 6", "2 NEW D 1 1"},
                         conversion.Rows("SELECT DocumentID, PartyName, PartyType, SortOrder FROM Parties WHERE ID > 3 ORDER BY ID").Select(Function(row) String.Join(" ", row.ItemArray)))
            Assert.Equal({"1 LOT 1 4", "2 LOT 2 1"},
                         conversion.Rows("SELECT DocID, Notes, LegalSort FROM Legals WHERE ID > 1 ORDER BY ID").Select(Function(row) String.Join(" ", row.ItemArray)))
        End Using
    End Sub

End Class
