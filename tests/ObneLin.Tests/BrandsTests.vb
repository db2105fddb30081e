''' <summary>
''' Drives the Brands, Brand parties and Brand legals sections together over one export set and
''' reads the destination tables back. The Brands helper seeds a department, a BRANDS custom-field
''' group and two instruments, then writes four export files, and only the legal rows change between
''' tests. Each test runs its sections in one batch through Conversion.Run before querying. The
''' legal rows reach their documents through the ConversionKeys rows that the Brands section writes,
''' so both tests include that section.
''' </summary>
Public Class BrandsTests

    ''' <summary>A Brands department, the BRANDS custom fields, and the instruments.</summary>
    Private Shared ReadOnly Seed() As String = {
        "INSERT INTO Departments (DepartmentID, Name) VALUES (7, 'Brands')",
        "INSERT INTO CustomFieldGroups (GroupID, Name) VALUES (3, 'BRANDS')",
        "INSERT INTO CustomFields (FieldID, GroupID, Name) VALUES (31, 3, 'ANIMAL TYPE'), (32, 3, 'LOCATION'), (33, 3, 'DESCRIPTION')",
        "INSERT INTO Instruments (InstrumentID, InstrumentName, Code) VALUES (5, 'CATTLE', 'CATTLE'), (6, 'HORSE', 'HORSE')"}

    ''' <summary>Two brands, B1 with a return address; parties of both and of an unknown link X9; the legals given.</summary>
    Private Shared Function Brands(ByVal ParamArray legals() As String) As Conversion
        Dim conversion As New Conversion(Seed)
        ' Document 102 has InstrumentDate 00000000 and an empty remark; the first test expects
        ' NULL for its DocumentDate.
        conversion.Export("Brands_DOCS.TXT", "DocNumber,DocType,RecordDate,RecordTime,InstrumentDate,Remark,NumPages,DocImageLink,ImageExists",
                          "101,CATTLE,20010203,0945,20010115,Fair entry,2,B1,N", "102,HORSE,20020304,1500,00000000,,1,B2,N")
        ' Only B1 has a return-address row, so document 102 should keep NULL in every return
        ' column.
        conversion.Export("Brands_MBKS.TXT", "DocImageLink,ReturnName,Address1,Address2,City,State,Zip", "B1,Ann Roe,1 Main St,Box 2,Elko,NV,89801")
        ' Party codes D, E and R test the type mapping. The X9 rows test that names whose link
        ' matches no document are dropped.
        conversion.Export("Brands_NAMS.TXT", "DocImageLink,PartyType,PartyName", "B1,D,ANN ROE", "B1,E,BOB ROE", "B1,D,CARL ROE", "B2,R,DAN POE", "X9,D,NOBODY")
        conversion.Export("Brands_PRPG.TXT", {"DocImageLink,PropertyDescription"}.Concat(legals).ToArray())
        Return conversion
    End Function

    <Fact>
    Public Sub BrandsBecomeDocumentsWithTheirPartiesAndCustomFields()
        ' Neither the empty description nor the X9 legal, which has no document, should leave a
        ' custom value.
        Using conversion = Brands("B1,Bar over A", "B1,", "X9,RIGHT SHOULDER")
            Dim log = conversion.Run("Brands", "Brand parties", "Brand legals")
            For Each section In {"Brands", "Brand parties", "Brand legals"}
                ' Log lines put two spaces before the section name, so the suffix being matched
                ' includes them.
                Assert.Contains(log, Function(line) line.EndsWith("  " & section & " finished"))
            Next

            Dim docs = conversion.Rows("SELECT * FROM Documents ORDER BY DocNumber")
            Assert.Equal({"101", "102"}, docs.Select(Function(d) CStr(d("DocNumber"))))
            Dim b1 = docs(0)
            Assert.Equal(7, CInt(b1("DepartmentID")))
            Assert.Equal(#2/3/2001 9:45:00 AM#, CDate(b1("RecordDateTime")))
            Assert.Equal(#1/15/2001#, CDate(b1("DocumentDate")))
            Assert.True(IsDBNull(docs(1)("DocumentDate")))
            Assert.Equal("Fair entry", CStr(b1("Notes")))
            Assert.Equal(2, CInt(b1("Pages")))
            Assert.Equal({"Ann Roe", "1 Main St", "Box 2", "Elko", "NV", "89801"},
                         {"ReturnTo", "ReturnAdd1", "ReturnAdd2", "ReturnCity", "ReturnState", "ReturnZip"}.Select(Function(c) CStr(b1(c))))
            Assert.True(IsDBNull(docs(1)("ReturnTo")))

            Dim id1 = CInt(b1("DocID")), id2 = CInt(docs(1)("DocID"))
            Assert.Equal({id1 & " B1 Brands", id2 & " B2 Brands"},
                         conversion.Rows("SELECT DocID, DocumentID, Department FROM ConversionKeys ORDER BY DocumentID").Select(Function(k) k(0) & " " & k(1) & " " & k(2)))
            ' Each DocType finds the seeded instrument with the same code: CATTLE maps to 5 and
            ' HORSE to 6.
            Assert.Equal({id1 & " 5", id2 & " 6"},
                         conversion.Rows("SELECT DocID, InstrumentId FROM DocumentInstruments ORDER BY DocID").Select(Function(i) i(0) & " " & i(1)))
            Assert.Equal({id1 & " 101 1", id2 & " 102 1"},
                         conversion.Rows("SELECT DocID, DocNumber, EventType FROM EventLogs ORDER BY DocID").Select(Function(e) e(0) & " " & e(1) & " " & e(2)))

            ' D becomes PartyType 1, while E and R both become 2. SortOrder counts within each
            ' document and type in file order, so CARL ROE is 1 2. NOBODY, under X9, is absent.
            Assert.Equal({id1 & " 1 1 ANN ROE", id1 & " 1 2 CARL ROE", id1 & " 2 1 BOB ROE", id2 & " 2 1 DAN POE"},
                         conversion.Rows("SELECT DocumentID, PartyType, SortOrder, PartyName FROM Parties ORDER BY DocumentID, PartyType, SortOrder").Select(Function(p) String.Join(" ", p.ItemArray)))

            ' Field 31 holds each document's DocType. No value goes to field 32 because no legal
            ' here mentions left or right.
            Assert.Equal({"31 " & id1 & " CATTLE", "31 " & id2 & " HORSE", "33 " & id1 & " Bar over A"},
                         conversion.Rows("SELECT FieldID, DocID, FieldValue FROM CustomFieldValues ORDER BY FieldID, DocID").Select(Function(v) String.Join(" ", v.ItemArray)))
        End Using
    End Sub

    <Fact>
    Public Sub LegalTextHoldingLeftOrRightInAnyCaseIsTheLocationElseTheDescription()
        ' UPRIGHT BAR counts as a location because RIGHT is matched as a substring, not as a word.
        Using conversion = Brands("B1,left hip", "B1,Right Shoulder", "B2,UPRIGHT BAR", "B2,Lazy S")
            conversion.Run("Brands", "Brand legals")
            ' The filter removes the ANIMAL TYPE rows from the Brands section. Ordering by v.ID
            ' keeps the legal file's order.
            Assert.Equal({"LOCATION left hip", "LOCATION Right Shoulder", "LOCATION UPRIGHT BAR", "DESCRIPTION Lazy S"},
                         conversion.Rows("SELECT f.Name, v.FieldValue FROM CustomFieldValues v JOIN CustomFields f ON f.FieldID = v.FieldID WHERE f.Name <> 'ANIMAL TYPE' ORDER BY v.ID").Select(Function(v) v(0) & " " & v(1)))
        End Using
    End Sub

End Class
