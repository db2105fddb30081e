''' <summary>
''' Runs the Commissioners' minutes section on small exports and checks the documents, parties,
''' conversion keys and copied images it produces. NewConversion seeds one department and one
''' instrument by name, points the image source at a src folder and turns on copy mode. Documents
''' and Parties are Friend query helpers. The first flattens each document with its instrument, key
''' and count of EventType 1 events. The second turns each party into a "type sort name" string.
''' Each test writes DOCS, NAMS and PRPG exports, runs the section, then reads the results back
''' through these helpers.
''' </summary>
Public Class CommissionersMinutesTests

    Private Const Header As String = "DocNumber,DocType,RecordDate,RecordTime,Remark,Book,Volume,Page,PageLetter,NumPages,DocImageLink,ImageExists"

    ''' <summary>A run with the department and instrument seeded.</summary>
    Friend Shared Function NewConversion(ByVal department As String, ByVal instrument As String) As Conversion
        ' The instrument gets an identity ID and code C. Documents with DocType MINUTES still come
        ' out linked to it.
        Dim conversion As New Conversion("INSERT INTO Departments (DepartmentID, Name) VALUES (7, '" & department & "')",
            "INSERT INTO Instruments (InstrumentName, Code) VALUES ('" & instrument & "', 'C')")
        conversion.Form.txtSrcImages.Text = Path.Combine(conversion.Folder, "src")
        conversion.Form.radCopy.Checked = True
        Return conversion
    End Function

    ''' <summary>Each document with its instrument, conversion key and number of Recorded events.</summary>
    Friend Shared Function Documents(ByVal conversion As Conversion) As DataRow()
        ' These are inner joins, so a document that lacks an instrument link or a conversion key
        ' drops out of the result rather than showing NULLs.
        Return conversion.Rows("SELECT d.*, i.InstrumentName, k.Department AS KeyDepartment, k.DocumentID AS Link, " &
            "(SELECT COUNT(*) FROM EventLogs e WHERE e.DocID = d.DocID AND e.EventType = 1) AS Events FROM Documents d " &
            "JOIN DocumentInstruments di ON di.DocID = d.DocID JOIN Instruments i ON i.InstrumentID = di.InstrumentId " &
            "JOIN ConversionKeys k ON k.DocID = d.DocID ORDER BY d.DocNumber")
    End Function

    ''' <summary>The parties of the document with that number, as "type sort name".</summary>
    Friend Shared Function Parties(ByVal conversion As Conversion, ByVal docNumber As String) As String()
        Return conversion.Rows("SELECT p.PartyType, p.SortOrder, p.PartyName FROM Parties p JOIN Documents d ON d.DocID = p.DocumentID WHERE d.DocNumber = '" &
            docNumber & "' ORDER BY p.PartyType, p.SortOrder").Select(Function(row) String.Join(" ", row.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub EachRowBecomesAMinutesDocumentWithPartiesAndImages()
        Using conversion = NewConversion("COMMISSIONER MM", "COMMISSONER COURT MINUTES")
            ' Images sit under src\Commissioner Courts\1985, named by link and a four-digit page.
            ' Only link 19850001 has files.
            Dim images = Directory.CreateDirectory(Path.Combine(conversion.Folder, "src", "Commissioner Courts", "1985")).FullName
            File.WriteAllText(Path.Combine(images, "19850001_0001.TIF"), "p1")
            File.WriteAllText(Path.Combine(images, "19850001_0002.TIF"), "p2")
            ' Document 100 says NumPages 0 but has two image files, and Pages is expected to be 2.
            ' Document 101 has no images and keeps its NumPages of 1.
            conversion.Export("Commissioner Courts_DOCS.TXT", Header,
                "100,MINUTES,19850307,0930,Regular session,00012,00003,00045,A,0,19850001,Y",
                "101,MINUTES,19850308,1000,,00012,00003,00000,,1,19850002,N")
            ' This NAMS file holds only a header. Each document still gets its DocType as the
            ' first type-1 party.
            conversion.Export("Commissioner Courts_NAMS.TXT", "DocImageLink,PartyType,PartyName")
            conversion.Export("Commissioner Courts_PRPG.TXT", "DocImageLink,MeetingName", "19850001,ROAD BOARD", "19850001,BUDGET")
            Assert.Contains(conversion.Run("Commissioners' minutes"), Function(line) line.EndsWith("Commissioners' minutes finished"))

            Dim docs = Documents(conversion)
            Assert.Equal({"100", "101"}, docs.Select(Function(row) CStr(row("DocNumber"))))
            ' KeyDepartment is Comm Minutes rather than the seeded department name, and each
            ' document gets exactly one EventType 1 event.
            Assert.All(docs, Sub(row) Assert.Equal({"7", "COMMISSONER COURT MINUTES", "Comm Minutes", "1"},
                {"DepartmentID", "InstrumentName", "KeyDepartment", "Events"}.Select(Function(column) CStr(row(column)))))
            Assert.Equal(New DateTime(1985, 3, 7, 9, 30, 0), docs(0)("RecordDateTime"))
            Assert.Equal("Regular session", docs(0)("Notes"))
            ' Book and volume change places, as at every caller; a page "00000" is no page.
            Assert.Equal({"19850001", "3", "12", "45A", "2"}, {"Link", "Book", "Volume", "Page", "Pages"}.Select(Function(column) CStr(docs(0)(column))))
            Assert.Equal({"19850002", "3", "12", "", "1"}, {"Link", "Book", "Volume", "Page", "Pages"}.Select(Function(column) docs(1)(column) & ""))

            ' The DocType comes first as party 1 1. PRPG meeting names become type-2 parties,
            ' numbered in file order.
            Assert.Equal({"1 1 MINUTES", "2 1 ROAD BOARD", "2 2 BUDGET"}, Parties(conversion, "100"))
            Assert.Equal({"1 1 MINUTES"}, Parties(conversion, "101"))
            ' Copied images are renamed to DocNumber, a dash and a four-digit page, with a
            ' lower-case tif extension.
            Assert.Equal({"100-0001.tif", "100-0002.tif"}, conversion.Rows("SELECT FileName FROM Images ORDER BY PageNumber").Select(Function(row) CStr(row(0))))
            ' The copy lands under resources\Images, then the department name, then the year,
            ' month abbreviation and day of record date 1985-03-07. The text p2 shows the second
            ' page was copied.
            Assert.Equal("p2", File.ReadAllText(Path.Combine(conversion.Folder, "resources", "Images", "COMMISSIONER MM", "1985", "Mar", "07", "100-0002.tif")))
        End Using
    End Sub

    ''' <summary>
    ''' loadCommisionMinutesNamesData gathers each image link's names, rows grouped by link; a link
    ''' met again after another stops the section. Meeting names gather by link wherever they stand.
    ''' </summary>
    <Fact>
    Public Sub NamesAreGroupedByImageLink()
        Using conversion = NewConversion("COMMISSIONER MM", "COMMISSONER COURT MINUTES")
            conversion.Export("Commissioner Courts_DOCS.TXT", Header, "400,MIN,19850307,0930,,,,,,1,19850001,N",
                "401,MIN,19850307,0930,,,,,,1,19850002,N", "402,MIN,19850307,0930,,,,,,1,19850003,N")
            conversion.Export("Commissioner Courts_NAMS.TXT", "DocImageLink,PartyType,PartyName", "19850001,1,SMITH", "19850001,1,JONES",
                "19850002,1,BROWN", "19850002,1,GREEN", "19850003,1,WHITE")
            conversion.Export("Commissioner Courts_PRPG.TXT", "DocImageLink,MeetingName", "19850001,ROADS", "19850002,BUDGET", "19850001,PARKS")
            Assert.Contains(conversion.Run("Commissioners' minutes"), Function(line) line.EndsWith("Commissioners' minutes finished"))
            ' Names follow the DocType party, taking sorts 2 and 3 in file order.
            Assert.Equal({"1 1 MIN", "1 2 SMITH", "1 3 JONES", "2 1 ROADS", "2 2 PARKS"}, Parties(conversion, "400"))
            Assert.Equal({"1 1 MIN", "1 2 BROWN", "1 3 GREEN", "2 1 BUDGET"}, Parties(conversion, "401"))
            Assert.Equal({"1 1 MIN", "1 2 WHITE"}, Parties(conversion, "402"))

            ' This NAMS file alternates its links, so 19850001 reappears after 19850002. The
            ' second run reuses the same destination.
            conversion.Export("Commissioner Courts_NAMS.TXT", "DocImageLink,PartyType,PartyName", "19850001,1,A", "19850002,1,B", "19850001,1,C", "19850002,1,D")
            ' The section stops, and the log line carries the dictionary's duplicate-key message.
            Assert.Contains(conversion.Run("Commissioners' minutes"), Function(line) line.Contains("Commissioners' minutes stopped: An item with the same key"))
            ' There are still three documents, so the stopped run added none.
            Assert.Equal(3, conversion.Rows("SELECT DocID FROM Documents").Length)
        End Using
    End Sub

End Class
