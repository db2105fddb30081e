''' <summary>
''' Checks the Images section, which carries TIF pages from the source image folder into
''' resources\Images and records them against documents. SourcePages lays out pages under
''' images\Real Property\&lt;first four characters of the link&gt; and points txtSrcImages at the
''' images root, so each test calls it before Run. The first test covers moving and where a page
''' sequence stops. The second covers the copy-skip and copy options when a destination file already
''' exists.
''' </summary>
Public Class ImagesTests

    ''' <summary>Writes source pages of an image link (text "page n") and returns their folder.</summary>
    Private Shared Function SourcePages(ByVal conversion As Conversion, ByVal link As String, ByVal ParamArray pages() As Integer) As String
        ' For link 19850012 the folder is images\Real Property\1985.
        Dim folder = Path.Combine(conversion.Folder, "images", "Real Property", link.Substring(0, 4))
        Directory.CreateDirectory(folder)
        For Each page In pages
            ' Page 2 of that link becomes 19850012_0002.TIF, and its text "page 2" lets later
            ' asserts tell which page landed where.
            File.WriteAllText(Path.Combine(folder, link & "_" & page.ToString("0000") & ".TIF"), "page " & page)
        Next
        conversion.Form.txtSrcImages.Text = Path.Combine(conversion.Folder, "images")
        Return folder
    End Function

    <Fact>
    Public Sub MovesEachPageUntilTheFirstMissingOneAndSetsThePageCount()
        Using conversion As New Conversion("INSERT INTO Departments VALUES (4, 'Land Records')")
            conversion.Export("Real Property_DOCS.TXT", "DocNumber,DocType,RecordDate,DocImageLink,ImageExists",
                              "100,DEED,19850307,19850012,Y", "101,DEED,19850307,19850013,Y", "102,DEED,19850307,19850014,N")
            ' Page 3 is absent, so only pages 1 and 2 are expected to move and page 4 stays
            ' behind.
            Dim source = SourcePages(conversion, "19850012", 1, 2, 4)
            ' This link starts at page 2, so nothing moves and document 101 keeps 0 pages. Link
            ' 19850014 is marked N, so its page stays too.
            SourcePages(conversion, "19850013", 2)
            SourcePages(conversion, "19850014", 1)
            conversion.Form.radMove.Checked = True
            Dim log = conversion.Run("Real Property documents", "Images")
            Assert.Contains(log, Function(line) line.EndsWith("Images finished"))
            ' The path is the department name followed by the record date 19850307 split as
            ' 1985\Mar\07.
            Dim dest = Path.Combine(conversion.Folder, "resources", "Images", "Land Records", "1985", "Mar", "07")
            ' Every file under resources is listed. Cutting off the dest prefix makes the assert
            ' fail if any page landed in another folder.
            Assert.Equal({"100-0001.tif", "100-0002.tif"}, Directory.GetFiles(Path.Combine(conversion.Folder, "resources"), "*", SearchOption.AllDirectories).Select(Function(file) file.Substring(dest.Length + 1)).OrderBy(Function(name) name))
            Assert.Equal("page 2", File.ReadAllText(Path.Combine(dest, "100-0002.tif")))
            Assert.Equal({"19850012_0004.TIF", "19850013_0002.TIF", "19850014_0001.TIF"}, Directory.GetFiles(source).Select(Function(file) Path.GetFileName(file)).OrderBy(Function(name) name))
            Assert.Equal({"100|100-0001.tif|Land Records\1985\Mar\07|1", "100|100-0002.tif|Land Records\1985\Mar\07|2"},
                         conversion.Rows("SELECT d.DocNumber, i.FileName, i.RelativePath, i.PageNumber FROM Images i JOIN Documents d ON d.DocID = i.DocID ORDER BY i.ID").Select(Function(row) String.Join("|", row.ItemArray)))
            Assert.Equal({"100 2", "101 0", "102 0"}, conversion.Rows("SELECT DocNumber, Pages FROM Documents ORDER BY DocNumber").Select(Function(row) String.Join(" ", row.ItemArray)))
        End Using
    End Sub

    <Fact>
    Public Sub CopySkipKeepsAnExistingFileAndCopyOverwritesItBothKeepingTheSource()
        ' Document 100 already exists with 9 pages, and a key ties link 19850012 to DocID 1, so
        ' the export needs only the image columns.
        Using conversion As New Conversion("INSERT INTO Departments VALUES (4, 'Land Records')",
                                           "INSERT INTO Documents (DepartmentID, DocNumber, RecordDateTime, Pages) VALUES (4, '100', '1985-03-07 09:30:00', 9)",
                                           "INSERT INTO ConversionKeys (DocID, DocumentID) VALUES (1, '19850012')")
            conversion.Export("Real Property_DOCS.TXT", "DocImageLink,ImageExists", "19850012,YES")
            Dim source = SourcePages(conversion, "19850012", 1)
            Dim dest = Path.Combine(conversion.Folder, "resources", "Images", "Land Records", "1985", "Mar", "07", "100-0001.tif")
            Directory.CreateDirectory(Path.GetDirectoryName(dest))
            File.WriteAllText(dest, "stored")
            conversion.Form.radCopySkip.Checked = True
            Assert.Contains(conversion.Run("Images"), Function(line) line.EndsWith("100-0001.tif image file already exists"))
            Assert.Equal("stored", File.ReadAllText(dest))
            conversion.Form.radCopy.Checked = True
            conversion.Run("Images")
            Assert.Equal("page 1", File.ReadAllText(dest))
            Assert.True(File.Exists(Path.Combine(source, "19850012_0001.TIF")))
            ' After the skip run and the overwrite run there is one Images row, and Pages has gone
            ' from 9 to 1.
            Assert.Equal(1, CInt(conversion.Rows("SELECT COUNT(*) FROM Images").Single()(0)))
            Assert.Equal(1, CInt(conversion.Rows("SELECT Pages FROM Documents").Single()(0)))
        End Using
    End Sub

End Class
