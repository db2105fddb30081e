''' <summary>
''' Checks the Military discharges section, which turns DOCS rows into documents with a return
''' address, parties, remarks and images, grouping NAMS rows by image link. NewConversion builds on
''' CommissionersMinutesTests.NewConversion with the Military Discharge department and instrument
''' and adds a mailback for link 19460001 only. The asserts read results through that class's
''' Documents and Parties helpers.
''' </summary>
Public Class MilitaryTests

    Private Const Header As String = "DocNumber,DocType,RecordDate,RecordTime,InstrumentDate,Remark,Book,Volume,Page,PageLetter,NumPages,DocImageLink,ImageExists"
    Private Const Names As String = "DocImageLink,PartyType,PartyName"

    Private Shared Function NewConversion() As Conversion
        Dim conversion = CommissionersMinutesTests.NewConversion("Military Discharge", "MILITARY DISCHARGE")
        conversion.Export("Military Discharges_MBKS.TXT", "DocImageLink,ReturnName,Address1,Address2,City,State,Zip",
            "19460001,VA OFFICE,1 MAIN ST,,SPRINGFIELD,IL,62701")
        Return conversion
    End Function

    <Fact>
    Public Sub EachRowBecomesADischargeWithAddressPartiesAndImages()
        Using conversion = NewConversion()
            Dim images = Directory.CreateDirectory(Path.Combine(conversion.Folder, "src", "Military Discharges", "1946")).FullName
            File.WriteAllText(Path.Combine(images, "19460001_0001.TIF"), "p1")
            conversion.Export("Military Discharges_DOCS.TXT", Header,
                "200,DD214,19460115,1015,19451231,Honorable,00004,00000,00010,,3,19460001,Y",
                "201,DD214,19460116,0800,00000000,,00004,00002,00000,,1,19460002,N")
            conversion.Export("Military Discharges_NAMS.TXT", Names, "19460001,1,DOE JOHN", "19460001,2,US ARMY")
            conversion.Export("Military Discharges_PRPG.TXT", "DocImageLink,Remark", "19460001,PFC", "19460001,PURPLE HEART")
            Assert.Contains(conversion.Run("Military discharges"), Function(line) line.EndsWith("Military discharges finished"))

            Dim docs = CommissionersMinutesTests.Documents(conversion)
            Assert.Equal({"200", "201"}, docs.Select(Function(row) CStr(row("DocNumber"))))
            ' Both documents get department 7, the MILITARY DISCHARGE instrument, key department
            ' Military and one event.
            Assert.All(docs, Sub(row) Assert.Equal({"7", "MILITARY DISCHARGE", "Military", "1"},
                {"DepartmentID", "InstrumentName", "KeyDepartment", "Events"}.Select(Function(column) CStr(row(column)))))
            Assert.Equal(New DateTime(1946, 1, 15, 10, 15, 0), docs(0)("RecordDateTime"))
            Assert.Equal(New DateTime(1945, 12, 31), docs(0)("DocumentDate"))
            Assert.True(IsDBNull(docs(1)("DocumentDate")))
            Assert.Equal({"Honorable", "VA OFFICE", "1 MAIN ST", "SPRINGFIELD", "IL", "62701"},
                {"Notes", "ReturnTo", "ReturnAdd1", "ReturnCity", "ReturnState", "ReturnZip"}.Select(Function(column) CStr(docs(0)(column))))
            ' Only link 19460001 has a mailback row, so the second document has no return address.
            Assert.True(IsDBNull(docs(1)("ReturnTo")))
            ' Book and volume change places, as at every caller; a volume or page "00000" is none.
            Assert.Equal({"19460001", "", "4", "10", "1"}, {"Link", "Book", "Volume", "Page", "Pages"}.Select(Function(column) CStr(docs(0)(column))))
            ' Appending "" turns DBNull into an empty string. Pages is 1 for both rows, though the
            ' first gives NumPages 3.
            Assert.Equal({"19460002", "2", "4", "", "1"}, {"Link", "Book", "Volume", "Page", "Pages"}.Select(Function(column) docs(1)(column) & ""))

            ' Each entry shows two numbers and then the name. The first number separates DOE JOHN
            ' (1) from US ARMY and the PRPG remarks (2), and the second counts within that group.
            Assert.Equal({"1 1 DOE JOHN", "2 1 US ARMY", "2 2 PFC", "2 3 PURPLE HEART"}, CommissionersMinutesTests.Parties(conversion, "200"))
            Assert.Empty(CommissionersMinutesTests.Parties(conversion, "201"))
            Assert.Equal("200-0001.tif", conversion.Rows("SELECT FileName FROM Images")(0)(0))
            ' The copied page keeps its content "p1" and is renamed from the link to document
            ' number 200, in the folder Military Discharge\1946\Jan\15 taken from the record date.
            Assert.Equal("p1", File.ReadAllText(Path.Combine(conversion.Folder, "resources", "Images", "Military Discharge", "1946", "Jan", "15", "200-0001.tif")))
        End Using
    End Sub

    ''' <summary>
    ''' loadMilitaryNamesData groups adjacent rows of one image link: the last plain name is the
    ''' Grantor, the first name holding ARMY the branch; a last group without a plain name is dropped
    ''' (and with it the document's remarks); a link met again after another stops the section.
    ''' </summary>
    <Fact>
    Public Sub NamesAreGroupedByAdjacentImageLinks()
        Using conversion = NewConversion()
            conversion.Export("Military Discharges_DOCS.TXT", Header, "300,DD214,19460115,1015,,,,,,,1,19460001,N",
                "301,DD214,19460115,1015,,,,,,,1,19460002,N", "302,DD214,19460115,1015,,,,,,,1,19460003,N")
            conversion.Export("Military Discharges_NAMS.TXT", Names, "19460001,1,DOE JOHN", "19460001,1,DOE JAMES", "19460001,2,US ARMY",
                "19460001,2,ARMY AIR CORPS", "19460002,2,US ARMY", "19460003,2,ARMY RESERVE")
            conversion.Export("Military Discharges_PRPG.TXT", "DocImageLink,Remark", "19460002,MEDAL", "19460003,RIBBON")
            Assert.Contains(conversion.Run("Military discharges"), Function(line) line.EndsWith("Military discharges finished"))
            ' Of the plain names DOE JOHN and DOE JAMES the last is kept, and ARMY AIR CORPS is
            ' dropped after US ARMY.
            Assert.Equal({"1 1 DOE JAMES", "2 1 US ARMY"}, CommissionersMinutesTests.Parties(conversion, "300"))
            ' 19460002 has only a branch but is not the last group, so it keeps MEDAL; 19460003 is
            ' last and loses RIBBON.
            Assert.Equal({"2 1 US ARMY", "2 2 MEDAL"}, CommissionersMinutesTests.Parties(conversion, "301"))
            Assert.Empty(CommissionersMinutesTests.Parties(conversion, "302"))

            ' Link 19460001 reappears after 19460002, which makes the rerun stop.
            conversion.Export("Military Discharges_NAMS.TXT", Names, "19460001,1,A", "19460002,1,B", "19460001,1,C")
            Assert.Contains(conversion.Run("Military discharges"), Function(line) line.Contains("Military discharges stopped: An item with the same key"))
            ' The stopped run leaves the document count at the three from the first run.
            Assert.Equal(3, conversion.Rows("SELECT DocID FROM Documents").Length)
        End Using
    End Sub

End Class
