''' <summary>
''' Checks the Marriage licenses section, which joins the DOCS, NAMS, MBKS and RMKS exports of one
''' license by image link. It writes Documents, MarriageLicenses, Parties and MarriageParties, plus
''' the key, instrument, event and image rows. The shared seed supplies the Marriage department, the
''' states used to turn a state name into an ID, and the ML instrument. Values flattens rows for
''' comparison, and one test calls loadMarriageNamesData directly to check how names are grouped.
''' </summary>
Public Class MarriageLicensesTests

    ''' <summary>
    ''' Department 7, Idaho as 1, Utah as 2 and ML as the first instrument; later asserts expect
    ''' these IDs.
    ''' </summary>
    Private Shared ReadOnly seed() As String = {"INSERT INTO Departments (DepartmentID, Name) VALUES (7, 'Marriage')",
                                               "INSERT INTO States (StateID, Name) VALUES (1, 'Idaho'), (2, 'Utah')",
                                               "INSERT INTO Instruments (InstrumentName, Code) VALUES ('ML', 'ML')"}
    Private Const docsHeader As String = "LicenseNumber,DocType,RecordDate,RecordTime,MarriageDate,Book,Volume,Page,NumPages,Remark,Fee1,Fee2,DocImageLink,ImageExists"

    ''' <summary>Each row as "a|b|c", dates as yyyy-MM-dd HH:mm.</summary>
    Private Shared Function Values(ByVal rows() As DataRow) As String()
        ' Dates become text in one fixed format so the expected strings do not depend on culture.
        ' Other values are joined by their own text, so DBNull shows as empty.
        Return rows.Select(Function(row) String.Join("|", row.ItemArray.Select(Function(value) If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm"), value)))).ToArray()
    End Function

    <Fact>
    Public Sub ALicenseRowBecomesADocumentALicenseAndItsTwoParties()
        Using conversion As New Conversion(seed)
            Dim scans = Path.Combine(conversion.Folder, "scans", "Marriages", "1999")
            Directory.CreateDirectory(scans)
            File.WriteAllText(Path.Combine(scans, "19990001_0001.TIF"), "page")
            conversion.Form.txtSrcImages.Text = Path.Combine(conversion.Folder, "scans")
            conversion.Form.radCopy.Checked = True
            ' Book 00012 and volume 00003 come out as volume 12 and book 3. Fee1 10.00 plus Fee2
            ' 2.50 gives the filing fee 12.50, and the RMKS remark is appended to REMARK after a
            ' line break.
            conversion.Export("Marriages_DOCS.TXT", docsHeader, "1999-12,ML,19990315,1430,19990320,00012,00003,00045,1,REMARK,10.00,2.50,19990001,Y")
            conversion.Export("Marriages_NAMS.TXT", "DocImageLink,PartyType,PartyName", "19990001,D,SMITH JOHN", "19990001,R,JONES MARY")
            conversion.Export("Marriages_MBKS.TXT", "DocImageLink,ReturnName,Address1,Address2,City,State,Zip", "19990001,J SMITH,1 MAIN ST,,BOISE,Utah,83702")
            conversion.Export("Marriages_RMKS.TXT", "DocImageLink,Remark", "19990001,SEE FILE")
            Assert.Contains(conversion.Run("Marriage licenses"), Function(line) line.EndsWith("Marriage licenses finished"))

            Assert.Equal({"1|7|1999-12|1999-03-15 14:30|1999-03-20 00:00|REMARK" & vbCrLf & "SEE FILE|3|12|45|1|12.50|J SMITH|1 MAIN ST|BOISE|Utah|83702"},
                         Values(conversion.Rows("SELECT DocID, DepartmentID, DocNumber, RecordDateTime, DocumentDate, Notes, Book, Volume, Page, Pages, FilingFee, ReturnTo, ReturnAdd1, ReturnCity, ReturnState, ReturnZip FROM Documents")))
            ' The cross join yields one row only if each of the three tables holds exactly one
            ' row.
            Assert.Equal({"1|19990001|Marriage|1|1|1999-12|1"}, Values(conversion.Rows("SELECT k.DocID, k.DocumentID, k.Department, i.InstrumentId, e.EventType, e.DocNumber, (SELECT COUNT(*) FROM Images WHERE DocID = 1) FROM ConversionKeys k, DocumentInstruments i, EventLogs e")))
            Assert.True(File.Exists(Path.Combine(conversion.Folder, "resources", "Images", "Marriage", "1999", "Mar", "15", "1999-12-0001.tif")))
            ' ApplicationDate repeats the record date, and the state name Utah becomes StateID 2.
            Assert.Equal({"1|1999-12|1999-03-15 14:30|1999-03-15 14:30|1999-03-20 00:00|1 MAIN ST|BOISE|2|83702|1"},
                         Values(conversion.Rows("SELECT ID, LicenseNumber, RecordedDate, ApplicationDate, MarriageDate, MailToStreet, MailToCity, MailToState, MailToZip, RecordedDocID FROM MarriageLicenses")))
            Assert.Equal({"1|SMITH JOHN|1", "1|JONES MARY|2"}, Values(conversion.Rows("SELECT DocumentID, PartyName, PartyType FROM Parties ORDER BY ID")))
            ' The first word of the party name is the last name: SMITH JOHN gives first name JOHN
            ' and last name SMITH.
            Assert.Equal({"1|1|JOHN|SMITH", "1|2|MARY|JONES"}, Values(conversion.Rows("SELECT LicenseID, Type, FirstName, LastName FROM MarriageParties ORDER BY ID")))
        End Using
    End Sub

    <Fact>
    Public Sub NamesAreGroupedByImageLinkAsGroomBrideAndOther()
        Using conversion As New Conversion()
            conversion.Export("Marriages_NAMS.TXT", "DocImageLink,PartyType,PartyName", "L1,D,SMITH JOHN", "L1,R,JONES MARY", "L1,D,DOE JIM",
                              "L2,R,ROE ANN", "L2,,POE SUE", "L3,D,LAST ONLY", "L4,R,BRIDE ONLY")
            conversion.Run()
            Using source As New Odbc.OdbcConnection(conversion.Form.txtSource.Text)
                source.Open()
                Dim names = ObneLin.modMain.loadMarriageNamesData(source, New List(Of ConversionStorage.Domain.ConversionLog), "[Marriages_NAMS.TXT]", "names")
                ' D fills Groom and R fills Bride. A third name or a blank type becomes Other, and
                ' an absent role stays empty. L4, with only a bride, yields no entry.
                Assert.Equal({"L1:Groom=SMITH JOHN,Bride=JONES MARY,Other=DOE JIM", "L2:Groom=,Bride=ROE ANN,Other=POE SUE", "L3:Groom=LAST ONLY,Bride="},
                             names.Select(Function(link) link.Key & ":" & String.Join(",", link.Value.Select(Function(name) name.Key & "=" & name.Value))))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GroomNamesSplitOffAValidLastWordAsSuffixAndBrideNamesNever()
        Using conversion As New Conversion(seed)
            conversion.Export("Marriages_DOCS.TXT", docsHeader, "1,ML,19990315,1430,,,,,,,,,L1,N", "2,ML,19990315,1430,,,,,,,,,L2,N")
            conversion.Export("Marriages_NAMS.TXT", "DocImageLink,PartyType,PartyName", "L1,D,SMITH JOHN ROBERT JR", "L1,R,JONES MARY ANN LEE",
                              "L2,D,DOE JIM ALAN LEE", "L2,R,ROE ANN")
            For Each export In {"MBKS", "RMKS"}
                conversion.Export("Marriages_" & export & ".TXT", "DocImageLink")
            Next
            Assert.Contains(conversion.Run("Marriage licenses"), Function(line) line.EndsWith("Marriage licenses finished"))
            ' JR ends the groom's name and becomes the suffix. LEE does not, so for DOE it stays
            ' in the middle name, and the bride keeps ANN LEE as middle name with no suffix.
            Assert.Equal({"1|1|SMITH|JOHN|ROBERT|JR", "1|2|JONES|MARY|ANN LEE|", "2|1|DOE|JIM|ALAN LEE|", "2|2|ROE|ANN||"},
                         Values(conversion.Rows("SELECT LicenseID, Type, LastName, FirstName, MiddleName, Suffix FROM MarriageParties ORDER BY ID")))
        End Using
    End Sub

    <Fact>
    Public Sub RowsWithoutDocTypeOrNamesAreLoggedNotConvertedAndAThirdNameIsLogged()
        Using conversion As New Conversion(seed)
            ' Row 1 has no DocType and row 2's link L2 has no names; only row 3, with three names,
            ' is converted.
            conversion.Export("Marriages_DOCS.TXT", docsHeader, "1,,19990315,1430,,,,,,,,,L1,N", "2,ML,19990315,1430,,,,,,,,,L2,N", "3,ML,19990315,1430,,,,,,,,,L3,N")
            conversion.Export("Marriages_NAMS.TXT", "DocImageLink,PartyType,PartyName", "L1,D,SMITH JOHN", "L1,R,JONES MARY",
                              "L3,D,DOE JIM", "L3,R,ROE ANN", "L3,R,POE SUE")
            For Each export In {"MBKS", "RMKS"}
                conversion.Export("Marriages_" & export & ".TXT", "DocImageLink")
            Next
            Assert.Contains(conversion.Run("Marriage licenses"), Function(line) line.EndsWith("Marriage licenses finished"))
            Assert.Equal({"3"}, Values(conversion.Rows("SELECT DocNumber FROM Documents")))
            ' The filter drops Invalid_Entry rows except those whose exception starts with Invalid
            ' M. The rejected rows log DocID 0, and the third name POE SUE is logged against DocID
            ' 1.
            Assert.Equal({"0|1|Invalid Marriage Document|", "0|2|Invalid Marriage Document|", "1|3|More than two names|POE SUE"},
                         Values(conversion.Rows("SELECT DocID, DocNumber, Exception, NewValue FROM ConversionLogs WHERE Type <> 'Invalid_Entry' OR Exception LIKE 'Invalid M%' ORDER BY ID")))
        End Using
    End Sub

End Class
