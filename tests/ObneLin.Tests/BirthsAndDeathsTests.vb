''' <summary>
''' Checks that running the Births and Deaths sections turns exported DOCS, MBKS, RMKS and NAMS text
''' files into rows of Documents, BirthAndDeath, ConversionKeys, DocumentInstruments, EventLogs,
''' Images and ConversionLogs, and copies scanned pages. Every test builds a fresh Conversion seeded
''' with the BIRTH and DEATH departments and one CERT instrument, writes the export files, runs one
''' section and expects its finished line. Results are compared as strings built by Lines, so a NULL
''' shows as an empty field between bars. The last two tests feed faulty NAMS rows and pin down how
''' names are grouped by DocImageLink, split and logged.
''' </summary>
Public Class BirthsAndDeathsTests

    ''' <summary>
    ''' This is the full DOCS column order; the name tests pass only DocNumber, RecordDate,
    ''' InstrumentDate and DocImageLink and still expect the section to finish.
    ''' </summary>
    Private Const DocsHeader As String = "DocNumber,DocType,RecordDate,RecordTime,InstrumentDate,Remark,Book,Volume,Page,PageLetter,NumPages,DocImageLink,ImageExists"
    ''' <summary>
    ''' DeathDate is the last column, so a birth row with no death date ends in a bar, as in
    ''' "...|2001-03-01 00:00|".
    ''' </summary>
    Private Const Records As String = "SELECT DocID, RecordType, FirstName, MiddleName, LastName, MotherName, FatherName, BirthDate, DeathDate FROM BirthAndDeath ORDER BY DocID"
    Private Const Logs As String = "SELECT DocID, DocNumber, NewValue, Exception, ConversionSection, Type FROM ConversionLogs ORDER BY ID"

    ''' <summary>A destination with both departments and one instrument.</summary>
    Private Shared Function NewConversion() As Conversion
        ' The instrument gets identity 1, which the DocumentInstruments checks expect; births land
        ' in department 1 (BIRTH) and deaths in department 2 (DEATH), and these names also head
        ' the image paths.
        Dim conversion As New Conversion("INSERT INTO Departments VALUES (1, 'BIRTH')", "INSERT INTO Departments VALUES (2, 'DEATH')",
                                         "INSERT INTO Instruments (InstrumentName, Code) VALUES ('CERT', 'CERT')")
        ' Scans are read from a scans folder inside the test's own folder.
        conversion.Form.txtSrcImages.Text = Path.Combine(conversion.Folder, "scans")
        conversion.Form.radCopy.Checked = True
        Return conversion
    End Function

    ''' <summary>Writes page 1 of a link's image where the sections look for it.</summary>
    Private Shared Sub Scan(ByVal conversion As Conversion, ByVal folder As String, ByVal link As String)
        ' The subfolder is the link's first four characters, so link 20010001 in Births Index is
        ' written as scans/Births Index/2001/20010001_0001.TIF.
        Dim dir = Path.Combine(conversion.Folder, "scans", folder, link.Substring(0, 4))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, link & "_0001.TIF"), "tif")
    End Sub

    ''' <summary>Each row a query returns as its values joined by "|", dates as yyyy-MM-dd HH:mm.</summary>
    Private Shared Function Lines(ByVal conversion As Conversion, ByVal sql As String) As String()
        ' Dates lose their seconds and DBNull prints as an empty string, so a birth document with
        ' no names reads "2|Birth|||||||".
        Return conversion.Rows(sql).Select(Function(r) String.Join("|", r.ItemArray.Select(
            Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm"), v.ToString())))).ToArray()
    End Function

    <Fact>
    Public Sub BirthRowsBecomeDocumentsAndBirthRecordsWithTheirImages()
        Using conversion = NewConversion()
            ' The second row's InstrumentDate 00000000 gives a NULL DocumentDate, and its link
            ' 20010002 gets no scan.
            conversion.Export("Births Index_DOCS.TXT", DocsHeader, "1001,CERT,20010305,0930,20010301,Home,00001,00012,00034,A,2,20010001,Y",
                              "1002,CERT,20010306,1015,00000000,,00001,00000,00000,,1,20010002,N")
            conversion.Export("Births Index_MBKS.TXT", "DocImageLink,ReturnName,Address1,Address2,City,State,Zip", "20010001,ANN DOE,1 MAIN,,TOWN,TX,75001")
            conversion.Export("Births Index_RMKS.TXT", "DocImageLink,Remark", "20010001,Late", "20010001,Amended")
            conversion.Export("Births Index_NAMS.TXT", "DocImageLink,PartyType,PartyName", "20010001,D,DOE JOHN PAUL", "20010001,I,DOE MARY", "20010001,F,DOE RICK")
            Scan(conversion, "Births Index", "20010001")
            Assert.Contains(conversion.Run("Births"), Function(line) line.EndsWith("Births finished"))

            Dim docs = conversion.Rows("SELECT * FROM Documents ORDER BY DocID")
            Assert.Equal({"1001", "1002"}, docs.Select(Function(r) CStr(r("DocNumber"))))
            Assert.All(docs, Sub(r) Assert.Equal(1, CInt(r("DepartmentID"))))
            ' RecordDate 20010305 and RecordTime 0930 combine into 2001-03-05 09:30.
            Assert.Equal(New Date(2001, 3, 5, 9, 30, 0), docs(0)("RecordDateTime"))
            Assert.Equal(New Date(2001, 3, 1), docs(0)("DocumentDate"))
            Assert.Equal(DBNull.Value, docs(1)("DocumentDate"))
            ' The DOCS remark comes first, then each RMKS remark for the link in file order,
            ' joined by CR LF.
            Assert.Equal("Home" & vbCrLf & "Late" & vbCrLf & "Amended", docs(0)("Notes"))
            ' Export Book 00001 and Volume 00012 come out as Volume "1" and Book "12", Page 00034
            ' gains its letter as "34A", and Pages is 1 although NumPages is 2.
            Assert.Equal({"12", "1", "34A", "1", "ANN DOE", "TOWN", "75001"},
                         {"Book", "Volume", "Page", "Pages", "ReturnTo", "ReturnCity", "ReturnZip"}.Select(Function(c) docs(0)(c).ToString()))
            Assert.Equal({"20010001|1|Birth", "20010002|2|Birth"}, Lines(conversion, "SELECT DocumentID, DocID, Department FROM ConversionKeys ORDER BY ID"))
            Assert.Equal({"1|1", "2|1"}, Lines(conversion, "SELECT DocID, InstrumentId FROM DocumentInstruments ORDER BY DocID"))
            Assert.Equal({"1|1001|1", "2|1002|1"}, Lines(conversion, "SELECT DocID, DocNumber, EventType FROM EventLogs ORDER BY DocID"))
            Assert.Equal({"1|Birth|JOHN|PAUL|DOE|DOE MARY|DOE RICK|2001-03-01 00:00|", "2|Birth|||||||"}, Lines(conversion, Records))
            ' The image is renamed DocNumber-page and filed by department and record date
            ' 2001-03-05 as BIRTH\2001\Mar\05; the unscanned link gets no Images row.
            Assert.Equal({"1|1001-0001.tif|BIRTH\2001\Mar\05|1"}, Lines(conversion, "SELECT DocID, FileName, RelativePath, PageNumber FROM Images"))
            Assert.True(File.Exists(Path.Combine(conversion.Folder, "resources", "Images", "BIRTH", "2001", "Mar", "05", "1001-0001.tif")))
            Assert.Empty(Lines(conversion, Logs))
        End Using
    End Sub

    <Fact>
    Public Sub DeathRowsBecomeDocumentsAndDeathRecordsWithTheirImages()
        Using conversion = NewConversion()
            conversion.Export("Deaths Index_DOCS.TXT", DocsHeader, "2001,CERT,19990710,1400,19990704,Obituary,00002,00000,00005,,1,19990001,Y",
                              "2002,CERT,19990711,0800,00000000,,,00000,00000,,1,19990002,N")
            conversion.Export("Deaths Index_RMKS.TXT", "DocImageLink,Remark", "19990001,Obit")
            conversion.Export("Deaths Index_NAMS.TXT", "DocImageLink,PartyType,PartyName", "19990001,D,ROE JAMES LEE", "19990001,I,ROE JIM")
            Scan(conversion, "Deaths Index", "19990001")
            Assert.Contains(conversion.Run("Deaths"), Function(line) line.EndsWith("Deaths finished"))

            ' Book 00002 becomes Volume 2 while the zero Volume leaves Book empty, and party I
            ' "ROE JIM" is added to Notes as an AKA line after the remarks; row 2 keeps only its
            ' dates, number and Pages 1.
            Assert.Equal({"1|2|2001|1999-07-10 14:00|1999-07-04 00:00|Obituary" & vbCrLf & "Obit" & vbCrLf & "AKA: ROE JIM||2|5|1", "2|2|2002|1999-07-11 08:00||||||1"},
                         Lines(conversion, "SELECT DocID, DepartmentID, DocNumber, RecordDateTime, DocumentDate, Notes, Book, Volume, Page, Pages FROM Documents ORDER BY DocID"))
            Assert.Equal({"19990001|1|Death", "19990002|2|Death"}, Lines(conversion, "SELECT DocumentID, DocID, Department FROM ConversionKeys ORDER BY ID"))
            Assert.Equal({"1|1", "2|1"}, Lines(conversion, "SELECT DocID, InstrumentId FROM DocumentInstruments ORDER BY DocID"))
            Assert.Equal({"1|2001|1", "2|2002|1"}, Lines(conversion, "SELECT DocID, DocNumber, EventType FROM EventLogs ORDER BY DocID"))
            ' For deaths, InstrumentDate 1999-07-04 fills DeathDate, and the mother and father
            ' columns stay empty.
            Assert.Equal({"1|Death|JAMES|LEE|ROE||||1999-07-04 00:00", "2|Death|||||||"}, Lines(conversion, Records))
            ' The path uses the record date 1999-07-10, not the death date.
            Assert.Equal({"1|2001-0001.tif|DEATH\1999\Jul\10|1"}, Lines(conversion, "SELECT DocID, FileName, RelativePath, PageNumber FROM Images"))
            Assert.True(File.Exists(Path.Combine(conversion.Folder, "resources", "Images", "DEATH", "1999", "Jul", "10", "2001-0001.tif")))
            Assert.Empty(Lines(conversion, Logs))
        End Using
    End Sub

    <Fact>
    Public Sub BirthNamesAreGroupedByImageLinkSplitAndTheirIssuesLogged()
        Using conversion = NewConversion()
            conversion.Export("Births Index_DOCS.TXT", "DocNumber,RecordDate,InstrumentDate,DocImageLink",
                              "3001,20020101,00000000,20020001", "3002,20020101,00000000,20020002", "3003,20020101,00000000,20020003", "3004,20020101,00000000,20020004", "3005,20020101,00000000,20020005")
            conversion.Export("Births Index_MBKS.TXT", "DocImageLink,ReturnName")
            conversion.Export("Births Index_RMKS.TXT", "DocImageLink,Remark")
            ' Each link tests one case: four words for the child, two child names, two mother
            ' names, only a father, and two father names.
            conversion.Export("Births Index_NAMS.TXT", "DocImageLink,PartyType,PartyName",
                              "20020001,D,SMITH JOHN PAUL JR", "20020001,I,SMITH ANN",
                              "20020002,D,BROWN ANN", "20020002,D,BROWN ANNE", "20020002,F,BROWN BOB",
                              "20020003,I,GRAY MAE", "20020003,I,GRAY MAY",
                              "20020005,D,LANE SAM", "20020005,F,LANE DAD", "20020005,F,LANE POP",
                              "20020004,F,LONE DAD")
            Assert.Contains(conversion.Run("Births"), Function(line) line.EndsWith("Births finished"))

            ' A last link without a child name is dropped: its document keeps no names.
            Assert.Equal({"1|Birth|JOHN|PAUL JR|SMITH|SMITH ANN|||", "2|Birth|ANN||BROWN|BROWN ANNE|BROWN BOB||",
                          "3|Birth||||GRAY MAE|GRAY MAY||", "4|Birth|||||||", "5|Birth|SAM||LANE|LANE POP|LANE DAD||"}, Lines(conversion, Records))
            ' Each line holds DocID, DocNumber, the child name kept (empty for document 3, which
            ' has none), the issue, the section and the type; the four-word name still splits,
            ' with PAUL JR as middle name, but is logged as Too_Many_Names.
            Assert.Equal({"1|3001|SMITH JOHN PAUL JR|Child Name with more than 4 parts|Birth|Too_Many_Names",
                          "2|3002|BROWN ANN|Multiple Child Names|Birth|Invalid_Entry",
                          "3|3003||Multiple Mother Names|Birth|Invalid_Entry",
                          "5|3005|LANE SAM|Multiple Father Names|Birth|Invalid_Entry"}, Lines(conversion, Logs))
        End Using
    End Sub

    <Fact>
    Public Sub DeathNamesAreGroupedByImageLinkSplitAndTheirIssuesLogged()
        Using conversion = NewConversion()
            conversion.Export("Deaths Index_DOCS.TXT", "DocNumber,RecordDate,InstrumentDate,DocImageLink",
                              "4001,19980101,00000000,19980001", "4002,19980101,00000000,19980002", "4003,19980101,00000000,19980003")
            conversion.Export("Deaths Index_RMKS.TXT", "DocImageLink,Remark")
            ' The links test four words for the deceased, two deceased and two AKA names, and a
            ' party type X.
            conversion.Export("Deaths Index_NAMS.TXT", "DocImageLink,PartyType,PartyName",
                              "19980001,D,DOE JANE ANN MARIE",
                              "19980002,D,ROE RICK", "19980002,D,ROE RICHARD", "19980002,I,ROE R", "19980002,I,ROE RJ",
                              "19980003,X,ODD NAME")
            Assert.Contains(conversion.Run("Deaths"), Function(line) line.EndsWith("Deaths finished"))

            ' Only the first AKA name reaches Notes; documents without remarks or AKA names keep
            ' NULL Notes.
            Assert.Equal({"2|AKA: ROE R"}, Lines(conversion, "SELECT DocID, Notes FROM Documents WHERE Notes IS NOT NULL"))
            ' "DOE JANE ANN MARIE" keeps ANN MARIE as middle name, and of two deceased names the
            ' first, ROE RICK, is kept.
            Assert.Equal({"1|Death|JANE|ANN MARIE|DOE||||", "2|Death|RICK||ROE||||", "3|Death|||||||"}, Lines(conversion, Records))
            ' Two issues on one document share a single log line, with their messages joined by a
            ' space; the unknown party type names its letter and the name.
            Assert.Equal({"1|4001|DOE JANE ANN MARIE|Deceased Name with more than 4 parts|Death|Too_Many_Names",
                          "2|4002|ROE RICK|Multiple deceased names Multiple deceased AKA names|Death|Invalid_Entry",
                          "3|4003||Different Party Type: (X) for name ODD NAME|Death|Invalid_Entry"}, Lines(conversion, Logs))
        End Using
    End Sub

End Class
