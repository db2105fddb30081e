' Writes and reads the records database's rows. Each class's Shared methods open their own
' connection through DBUtil.ConnectionString; a Domain object is one row of its table, each
' property a column of the same name.
Namespace Global.ConversionStorage.DataController

    ''' <summary>
    ''' Each entry goes through InsertRow, which opens and closes its own connection, so 50 entries
    ''' mean 50 connections and 50 INSERTs with no transaction around them. If one insert throws,
    ''' the entries before it stay stored, the rest are not, and the exception reaches the caller
    ''' with the list still full. No key name is passed, so every ConversionLog property, DocID
    ''' included, is written as a column.
    ''' </summary>
    Public Class ConversionLogProvider
        ''' <summary>Stores every entry at once; the caller clears the list afterwards.</summary>
        Public Shared Sub StoreConversionLogs(ByVal logs As List(Of Domain.ConversionLog))
            For Each log As Domain.ConversionLog In logs
                DBUtil.InsertRow("ConversionLogs", log)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' No key name is passed, so DocID goes in as given, and GetKeyId later finds it again through
    ''' the DocumentID column.
    ''' </summary>
    Public Class ConversionKeyProvider
        Public Shared Sub StoreConversionKey(ByVal key As Domain.ConversionKey)
            DBUtil.InsertRow("ConversionKeys", key)
        End Sub
    End Class

    Public Class Instruments
        ''' <summary>
        ''' Stores the instrument unless one of that name is already stored: ConvertInstruments
        ''' passes a code once for each export it appears in.
        ''' </summary>
        Public Shared Sub StoreInstrument(ByVal instrument As Domain.Instrument)
            ' ReadRow returns Nothing only when no row matches the name. A second instrument with
            ' the same name but another Code or Description is dropped without notice. The lookup
            ' and the insert each open their own connection.
            If DBUtil.ReadRow(Of Domain.Instrument)("SELECT * FROM Instruments WHERE InstrumentName = @p0", instrument.InstrumentName) Is Nothing Then
                DBUtil.InsertRow("Instruments", instrument)
            End If
        End Sub
    End Class

    Public Class Subdivisions
        Public Shared Sub StoreSubdivision(ByVal subdivision As Domain.Subdivision)
            ' InsertRow writes every Subdivision property, because no key name is given and the
            ' class has no ID property.
            DBUtil.InsertRow("Subdivisions", subdivision)
        End Sub
    End Class

    Public Class Customers
        Public Shared Sub StoreCustomer(ByVal customer As Domain.Customer)
            DBUtil.InsertRow("Customers", customer)
        End Sub
    End Class

    Public Class BookVaultListing
        Public Shared Sub StoreBookVaultListing(ByVal listing As Domain.BookVaultListing)
            ' The table here is BookVault, not a name matching the class. That table's ID column,
            ' which GetBookVaultFolderID reads, has no property in BookVaultListing, so the
            ' database assigns it.
            DBUtil.InsertRow("BookVault", listing)
        End Sub
    End Class

    Public Class BookVaultImages
        Public Shared Sub StoreBookVaultImage(ByVal image As Domain.BookVaultImage)
            DBUtil.InsertRow("BookVaultImages", image)
        End Sub
    End Class

    Public Class HistoricalIndexListings
        Public Shared Sub StoreHistoricalIndexListing(ByVal listing As Domain.HistoricalIndexListing)
            ' The table's ID column, which GetHistoricalFolderID reads, is not a property of
            ' HistoricalIndexListing, so the database assigns it.
            DBUtil.InsertRow("HistoricalIndexListings", listing)
        End Sub
    End Class

    Public Class HistoricalIndexImages
        Public Shared Sub StoreHistoricalIndexImage(ByVal image As Domain.HistoricalIndexImage)
            DBUtil.InsertRow("HistoricalIndexImages", image)
        End Sub
    End Class

    Public Class Documents
        ''' <summary>Stores a new document; its DocID is given by the database.</summary>
        Public Shared Sub StoreDocument(ByVal document As Domain.Document)
            ' DocID is left out of the INSERT, and InsertRow returns nothing, so document.DocID
            ' keeps whatever it held. The new ID has to be read back afterwards, for example
            ' through GetNewRecordID on "Documents". An unset RecordDateTime or DocumentDate is
            ' stored as NULL.
            DBUtil.InsertRow("Documents", document, "DocID")
        End Sub

        ''' <summary>The stored document of that number and department, or Nothing.</summary>
        Public Shared Function GetDocument(ByVal docNumber As String, ByVal departmentID As Integer) As Domain.Document
            ' DocNumber binds to @p0 and departmentID to @p1. Only the first row is used. NULL
            ' columns leave their property at its default (Nothing, 0 or Date.MinValue), so a NULL
            ' date reads back as an unset Date.
            Return DBUtil.ReadRow(Of Domain.Document)("SELECT * FROM Documents WHERE DocNumber = @p0 AND DepartmentID = @p1", docNumber, departmentID)
        End Function

        ''' <summary>Writes every field of the document over its stored row (by DocID).</summary>
        Public Shared Sub UpdateDocument(ByVal document As Domain.Document)
            ' Every property except DocID is written, the return address and ReceiptID included.
            ' Merge the stored row first, as UpdateExistingDocFields does, or those columns are
            ' overwritten. The affected-row count is discarded, so a DocID that matches no row
            ' raises no error.
            DBUtil.UpdateRow("Documents", document, "DocID")
        End Sub
    End Class

    Public Class DocumentInstruments
        Public Shared Sub StoreDocumentInstrument(ByVal docInstrument As Domain.DocumentInstrument)
            ' DocInstrumentID is left to the database, and the ID can be read back with
            ' GetDocInstrumentID.
            DBUtil.InsertRow("DocumentInstruments", docInstrument, "DocInstrumentID")
        End Sub

        ''' <summary>The DocumentInstruments row of that ID, or Nothing.</summary>
        Public Shared Function GetDocInstrument(ByVal docInstrumentID As Integer) As Domain.DocumentInstrument
            Return DBUtil.ReadRow(Of Domain.DocumentInstrument)("SELECT * FROM DocumentInstruments WHERE DocInstrumentID = @p0", docInstrumentID)
        End Function

        Public Shared Sub UpdateDocumentInstrument(ByVal docInstrument As Domain.DocumentInstrument)
            ' Both DocID and InstrumentId are written, and the row is found by DocInstrumentID.
            DBUtil.UpdateRow("DocumentInstruments", docInstrument, "DocInstrumentID")
        End Sub
    End Class

    Public Class BirthAndDeath
        Public Shared Sub StoreBirthAndDeath(ByVal record As Domain.BirthAndDeath)
            DBUtil.InsertRow("BirthAndDeath", record)
        End Sub
    End Class

    Public Class CustomFieldValue
        Public Shared Sub StoreCustomFieldValue(ByVal value As Domain.CustomFieldValue)
            DBUtil.InsertRow("CustomFieldValues", value)
        End Sub
    End Class

    Public Class Receipt
        Public Shared Sub StoreReceipt(ByVal receipt As Domain.Receipt)
            ' Receipt has no ID property, so the database assigns the receipt's key, and unset
            ' dates are stored as NULL.
            DBUtil.InsertRow("Receipts", receipt)
        End Sub
    End Class

    Public Class Parties
        Public Shared Sub StoreParty(ByVal party As Domain.Party)
            DBUtil.InsertRow("Parties", party)
        End Sub

        Public Shared Sub StoreParties(ByVal partyList As List(Of Domain.Party))
            For Each party As Domain.Party In partyList
                ' Each party is a separate insert on its own connection. SortOrder is stored
                ' exactly as set, and GetPartySort reads the highest value stored so far.
                StoreParty(party)
            Next
        End Sub
    End Class

    Public Class Legals
        Public Shared Sub StoreLegal(ByVal legal As Domain.Legal)
            DBUtil.InsertRow("Legals", legal)
        End Sub
    End Class

    Public Class MarriageLicense
        Public Shared Sub StoreLicenses(ByVal licenses As List(Of Domain.MarriageLicense))
            For Each license As Domain.MarriageLicense In licenses
                ' A license's unset dates are stored as NULL, and MailToState goes in as the
                ' number it holds.
                DBUtil.InsertRow("MarriageLicenses", license)
            Next
        End Sub
    End Class

    Public Class MarriageParty
        Public Shared Sub StoreMarriageParties(ByVal marriageParties As List(Of Domain.MarriageParty))
            For Each party As Domain.MarriageParty In marriageParties
                ' A party whose LicenseID has no value is stored with a NULL LicenseID.
                DBUtil.InsertRow("MarriageParties", party)
            Next
        End Sub
    End Class

    Public Class MarriageWitness
        Public Shared Sub StoreMarriageWitnesses(ByVal witnesses As List(Of Domain.MarriageWitness))
            For Each witness As Domain.MarriageWitness In witnesses
                DBUtil.InsertRow("MarriageWitnesses", witness)
            Next
        End Sub
    End Class

    Public Class MarriagePartyParent
        Public Shared Sub StoreMarriagePartyParents(ByVal parents As List(Of Domain.MarriagePartyParent))
            For Each parent As Domain.MarriagePartyParent In parents
                DBUtil.InsertRow("MarriagePartyParents", parent)
            Next
        End Sub
    End Class

    Public Class Images
        Public Shared Sub StoreImage(ByVal image As Domain.Image)
            ' Nothing here checks for a page that is already stored. ImageExists does that check
            ' on the caller's connection.
            DBUtil.InsertRow("Images", image)
        End Sub
    End Class

End Namespace
