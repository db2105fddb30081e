''' <summary>
''' Checks that the Document legals section turns property descriptions into Legals rows. Empty
''' descriptions are skipped, and LegalSort is numbered per document after the Real Property
''' documents section creates the documents and keys.
''' </summary>
Public Class DocumentLegalsTests

    <Fact>
    Public Sub EachNonEmptyDescriptionBecomesALegalNumberedPerDocument()
        Using conversion As New Conversion("INSERT INTO Departments VALUES (4, 'Land Records')")
            conversion.Export("Real Property_DOCS.TXT", "DocNumber,DocType,RecordDate,DocImageLink", "100,DEED,19850307,19850012", "101,DEED,19850308,19850013")
            ' The quoted description keeps its comma. The empty row takes no number, so LOT 3
            ' becomes legal 2.
            conversion.Export("Real Property_PRPG.TXT", "DocImageLink,PropertyDescription",
                              "19850012,""LOT 1, BLOCK 2""", "19850012,", "19850013,LOT 9", "19850012,LOT 3")
            Dim log = conversion.Run("Real Property documents", "Document legals")
            Assert.Contains(log, Function(line) line.EndsWith("Document legals finished"))
            Dim legals = conversion.Rows("SELECT d.DocNumber, l.Notes, l.LegalSort FROM Legals l JOIN Documents d ON d.DocID = l.DocID ORDER BY l.ID")
            Assert.Equal({"100|LOT 1, BLOCK 2|1", "101|LOT 9|1", "100|LOT 3|2"}, legals.Select(Function(row) String.Join("|", row.ItemArray)))
        End Using
    End Sub

End Class
