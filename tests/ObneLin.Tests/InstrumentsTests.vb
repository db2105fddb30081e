''' <summary>
''' Checks that the Instruments section collects DocType values from the Real Property and Brands
''' exports into Instruments, once each, with Code equal to the name.
''' </summary>
Public Class InstrumentsTests

    <Fact>
    Public Sub EveryDistinctDocTypeOfTheExportsBecomesAnInstrument()
        Using conversion As New Conversion()
            ' Row 2 has a blank DocType and LIEN appears in both exports; neither adds a fourth
            ' instrument.
            conversion.Export("Real Property_DOCS.TXT", "DocNumber,DocType", "1,DEED", "2,", "3,LIEN")
            conversion.Export("Brands_DOCS.TXT", "DocNumber,DocType", "4,LIEN", "5,BRAND")
            ' The other exports hold only a header, so they add no types.
            For Each export In {"Births Index", "Deaths Index", "Marriages", "Elections"}
                conversion.Export(export & "_DOCS.TXT", "DocNumber,DocType")
            Next
            Dim log = conversion.Run("Instruments")
            Assert.Contains(log, Function(line) line.EndsWith("Instruments finished"))
            Dim codes = conversion.Rows("SELECT InstrumentName, Code FROM Instruments ORDER BY InstrumentName")
            Assert.Equal({"BRAND", "DEED", "LIEN"}, codes.Select(Function(row) CStr(row("InstrumentName"))))
            Assert.Equal({"BRAND", "DEED", "LIEN"}, codes.Select(Function(row) CStr(row("Code"))))
        End Using
    End Sub

End Class
