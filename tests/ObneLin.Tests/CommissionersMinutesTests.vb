Public Class CommissionersMinutesTests

    Private Const Seed1 As String = "INSERT INTO Departments (DepartmentID, Name) VALUES (7, 'COMMISSIONER MM')"
    Private Const Seed2 As String = "INSERT INTO Instruments (InstrumentName, Code) VALUES ('COMMISSONER COURT MINUTES', 'CCM')"
    Private Const Header As String = "DocNumber,DocType,RecordDate,RecordTime,Remark,Book,Volume,Page,PageLetter,NumPages,DocImageLink,ImageExists"

    ''' <summary>The parties of the document with that number, as "type sort name".</summary>
    Private Shared Function Parties(ByVal conversion As Conversion, ByVal docNumber As String) As String()
        Return conversion.Rows("SELECT p.PartyType, p.SortOrder, p.PartyName FROM Parties p JOIN Documents d ON d.DocID = p.DocumentID WHERE d.DocNumber = '" &
            docNumber & "' ORDER BY p.PartyType, p.SortOrder").Select(Function(row) String.Join(" ", row.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub EachRowBecomesAMinutesDocumentWithPartiesAndImages()
        Using conversion As New Conversion(Seed1, Seed2, "INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', 'x')")
            conversion.Rows("UPDATE Options SET OptionValue = '" & conversion.Folder & "'")
            Dim images = Path.Combine(conversion.Folder, "src", "Commissioner Courts", "1985")
            Directory.CreateDirectory(images)
            File.WriteAllText(Path.Combine(images, "19850001_0001.TIF"), "p1")
            File.WriteAllText(Path.Combine(images, "19850001_0002.TIF"), "p2")
            conversion.Form.txtSrcImages.Text = Path.Combine(conversion.Folder, "src")
            conversion.Form.radCopy.Checked = True
            conversion.Export("Commissioner Courts_DOCS.TXT", Header,
                "100,MINUTES,19850307,0930,Regular session,00012,00003,00045,A,0,19850001,Y",
                "101,MINUTES,19850308,1000,,00012,00003,00000,,1,19850002,N")
            conversion.Export("Commissioner Courts_NAMS.TXT", "DocImageLink,PartyType,PartyName")
            conversion.Export("Commissioner Courts_PRPG.TXT", "DocImageLink,MeetingName", "19850001,ROAD BOARD", "19850001,BUDGET")
            Dim log = conversion.Run("Commissioners' minutes")
            Assert.Contains(log, Function(line) line.EndsWith("Commissioners' minutes finished"))

            Dim docs = conversion.Rows("SELECT d.*, i.InstrumentName, k.Department AS KeyDepartment, k.DocumentID AS Link, " &
                "(SELECT COUNT(*) FROM EventLogs e WHERE e.DocID = d.DocID AND e.EventType = 1) AS Events FROM Documents d " &
                "JOIN DocumentInstruments di ON di.DocID = d.DocID JOIN Instruments i ON i.InstrumentID = di.InstrumentId " &
                "JOIN ConversionKeys k ON k.DocID = d.DocID ORDER BY d.DocNumber")
            Assert.Equal({"100", "101"}, docs.Select(Function(row) CStr(row("DocNumber"))))
            Assert.All(docs, Sub(row)
                                 Assert.Equal(7, CInt(row("DepartmentID")))
                                 Assert.Equal("COMMISSONER COURT MINUTES", row("InstrumentName"))
                                 Assert.Equal("Comm Minutes", row("KeyDepartment"))
                                 Assert.Equal(1, CInt(row("Events")))
                             End Sub)
            Assert.Equal(New DateTime(1985, 3, 7, 9, 30, 0), docs(0)("RecordDateTime"))
            Assert.Equal("Regular session", docs(0)("Notes"))
            ' Book and volume change places, as at every caller (the volume goes to Book).
            Assert.Equal({"3", "12", "45A", "2"}, {docs(0)("Book"), docs(0)("Volume"), docs(0)("Page"), docs(0)("Pages")}.Select(Function(v) CStr(v)))
            Assert.Equal({"19850002", "3", "12", "", "1"}, {docs(1)("Link"), docs(1)("Book"), docs(1)("Volume"), docs(1)("Page") & "", docs(1)("Pages")}.Select(Function(v) CStr(v)))

            Assert.Equal({"1 1 MINUTES", "2 1 ROAD BOARD", "2 2 BUDGET"}, Parties(conversion, "100"))
            Assert.Equal({"1 1 MINUTES"}, Parties(conversion, "101"))
            Dim stored = conversion.Rows("SELECT FileName, RelativePath, PageNumber FROM Images ORDER BY PageNumber")
            Assert.Equal({"100-0001.tif", "100-0002.tif"}, stored.Select(Function(row) CStr(row("FileName"))))
            Dim copy = Path.Combine(conversion.Folder, "Images", "COMMISSIONER MM", "1985", "Mar", "07", "100-0002.tif")
            Assert.Equal("p2", File.ReadAllText(copy))
        End Using
    End Sub

End Class
