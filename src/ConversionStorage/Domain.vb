' The records database's rows as plain classes. Each class is stored in the table of the same
' name by ConversionStorage.DataController, and each property is a column of that name.
Namespace Global.ConversionStorage.Domain

    ''' <summary>
    ''' InsertRow turns every public property into a column and a parameter. A property added to any
    ''' class here therefore needs a matching column, or every insert of that class fails. ReadRow
    ''' skips columns that have no property, and it leaves a property without a column at its
    ''' default.
    ''' </summary>
    Public Class ConversionLog
        Public Property DocID As Integer
        Public Property DocNumber As String
        Public Property OriginalValue As String
        Public Property NewValue As String
        ''' <summary>
        ''' Holds the message text, not an exception object. LogException passes ex.Message here and
        ''' the full inner exception text to InnerException, or "" when there is none.
        ''' </summary>
        Public Property Exception As String
        Public Property InnerException As String
        Public Property Comment As String
        ''' <summary>
        ''' Text, so an enum value is stored by name, as LogException does with section.ToString().
        ''' </summary>
        Public Property ConversionSection As String
        Public Property Type As String
    End Class

    Public Class ConversionKey
        Public Property DocID As Integer
        ''' <summary>The source record's image link, not a DocID.</summary>
        Public Property DocumentID As String
        Public Property Department As String
        Public Property AttachmentID As String
    End Class

    Public Class Document
        ''' <summary>
        ''' An identity. InsertRow leaves it out on store, and UpdateRow uses it as the WHERE key.
        ''' </summary>
        Public Property DocID As Integer
        Public Property DepartmentID As Integer
        Public Property DocNumber As String
        ''' <summary>
        ''' Date.MinValue is stored as NULL by ToDbValue, and a NULL column reads back as
        ''' Date.MinValue.
        ''' </summary>
        Public Property RecordDateTime As Date
        Public Property DocumentDate As Date
        Public Property Notes As String
        Public Property Book As String
        Public Property Volume As String
        Public Property Page As String
        ''' <summary>
        ''' UpdateDocPages can later set this from the count of stored images (GetDocPages).
        ''' </summary>
        Public Property Pages As Integer
        Public Property FilingFee As Decimal
        Public Property Consideration As Decimal
        ''' <summary>
        ''' 0 means none. UpdateExistingDocFields then keeps the stored ReceiptID, so an update with
        ''' 0 never clears it.
        ''' </summary>
        Public Property ReceiptID As Integer
        ''' <summary>
        ''' UpdateExistingDocFields does not copy these return-address fields, so in update mode the
        ''' stored values survive.
        ''' </summary>
        Public Property ReturnTo As String
        Public Property ReturnAdd1 As String
        Public Property ReturnAdd2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
    End Class

    Public Class DocumentInstrument
        ''' <summary>
        ''' The identity that StoreDocumentInstrument leaves out.
        ''' </summary>
        Public Property DocInstrumentID As Integer
        Public Property DocID As Integer
        ''' <summary>
        ''' Spelled differently in case from the InstrumentID column that GetInstID reads. ReadRow
        ''' matches column names ignoring case.
        ''' </summary>
        Public Property InstrumentId As Integer
    End Class

    Public Class Instrument
        ''' <summary>
        ''' The key StoreInstrument checks before inserting. Instrument has no ID property, so the
        ''' InstrumentID column is left to the database.
        ''' </summary>
        Public Property InstrumentName As String
        Public Property Code As String
        Public Property Description As String
    End Class

    Public Class Subdivision
        Public Property SubdivisionName As String
        Public Property SubdivisionCode As String
    End Class

    Public Class Customer
        Public Property CustName As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property Phone As String
        Public Property Fax As String
        Public Property EMail As String
        Public Property Contact As String
        ''' <summary>
        ''' Credit and Debit default to False, and an unset flag is stored as false rather than
        ''' NULL.
        ''' </summary>
        Public Property Credit As Boolean
        Public Property Debit As Boolean
        Public Property ExternalID As String
    End Class

    Public Class Receipt
        Public Property ReceiptNumber As String
        Public Property ReceiptDateTime As Date
        Public Property CreateDateTime As Date
        Public Property Amount As Decimal
    End Class

    Public Class Party
        Public Property DocumentID As Integer
        Public Property PartyName As String
        ''' <summary>
        ''' An integer type. GetPartySort takes the same value to find the highest SortOrder for the
        ''' document and type.
        ''' </summary>
        Public Property PartyType As Integer
        Public Property SortOrder As Integer
    End Class

    Public Class Legal
        Public Property DocID As Integer
        Public Property Notes As String
        ''' <summary>
        ''' Numbered per document, continuing from the highest value that getLegalSort returns.
        ''' </summary>
        Public Property LegalSort As Integer
    End Class

    Public Class CustomFieldValue
        ''' <summary>
        ''' Found by group and name through GetCustomFieldID. A 0 from an unknown field is stored as
        ''' 0.
        ''' </summary>
        Public Property FieldID As Integer
        Public Property DocID As Integer
        Public Property FieldValue As String
    End Class

    Public Class Image
        Public Property DocID As Integer
        Public Property FileName As String
        Public Property RelativePath As String
        ''' <summary>
        ''' ImageExists checks for a stored row with this DocID and PageNumber.
        ''' </summary>
        Public Property PageNumber As Integer
    End Class

    Public Class BirthAndDeath
        Public Property DocID As Integer
        Public Property RecordType As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property MotherName As String
        Public Property FatherName As String
        ''' <summary>
        ''' An unset birth or death date is stored as NULL.
        ''' </summary>
        Public Property BirthDate As Date
        Public Property DeathDate As Date
    End Class

    Public Class MarriageLicense
        Public Property LicenseNumber As String
        Public Property RecordedDate As Date
        Public Property ApplicationDate As Date
        Public Property MarriageDate As Date
        Public Property MailToStreet As String
        Public Property MailToCity As String
        ''' <summary>The States row's ID.</summary>
        Public Property MailToState As Integer
        Public Property MailToZip As String
        ''' <summary>
        ''' A plain Integer, so 0 is stored as 0, not NULL.
        ''' </summary>
        Public Property RecordedDocID As Integer
    End Class

    Public Class MarriageParty
        ''' <summary>
        ''' Nullable, so Nothing is stored as NULL, and ReadRow converts to the underlying Integer
        ''' when reading.
        ''' </summary>
        Public Property LicenseID As Integer?
        Public Property Type As Integer
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property Suffix As String
        Public Property AltFirstName As String
        Public Property AltMiddleName As String
        Public Property AltLastName As String
        ''' <summary>
        ''' These are strings, even where they hold IDs, dates or counts (ProofTypeID, DOB,
        ''' MarriageCount and others). They are stored as given, and an empty string stays empty
        ''' rather than becoming NULL.
        ''' </summary>
        Public Property SSN As String
        Public Property BirthName As String
        Public Property MaidenName As String
        Public Property POB As String
        Public Property Birthplace As String
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property ResidenceCounty As String
        Public Property PrevMarriageLocation As String
        Public Property ApproximateEndDate As String
        Public Property FelonyLocation As String
        Public Property CourtType As String
        Public Property ProofDescription As String
        Public Property BirthCounty As String
        Public Property BirthCity As String
        Public Property TelephoneNumber As String
        Public Property EmailAddress As String
        Public Property PreviousPartner As String
        Public Property ProofTypeID As String
        Public Property RaceID As String
        Public Property EndReasonID As String
        Public Property MarriageCount As String
        Public Property College As String
        Public Property Education As String
        Public Property Gender As String
        Public Property ProofAge As String
        Public Property Classification As String
        Public Property DOB As String
        Public Property DateEnded As String
        ''' <summary>
        ''' These flags default to False, which is stored as false.
        ''' </summary>
        Public Property HasFelonyConviction As Boolean
        Public Property IsFirstMarriage As Boolean
        Public Property OtherNotMarried As Boolean
        Public Property VoluntaryContribution As Boolean
        Public Property EitherMarried As Boolean
        Public Property RelatedToApplicant As Boolean
        Public Property DelinquentSupport As Boolean
        Public Property DivorcedLast30 As Boolean
    End Class

    Public Class MarriagePartyParent
        ''' <summary>
        ''' Not nullable, unlike LicenseID on parties and witnesses, so an unset PartyID is stored
        ''' as 0.
        ''' </summary>
        Public Property PartyID As Integer
        Public Property Type As Integer
        Public Property FullName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property MaidenName As String
        Public Property POB As String
        Public Property Location As String
        Public Property Address As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
    End Class

    Public Class MarriageWitness
        ''' <summary>
        ''' Nullable, so Nothing is stored as NULL.
        ''' </summary>
        Public Property LicenseID As Integer?
        Public Property WitnessType As Integer
        Public Property FullName As String
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property Title As String
    End Class

    Public Class BookVaultListing
        Public Property Name As String
        ''' <summary>
        ''' 0 marks a root folder, as in GetBookVaultFolderID.
        ''' </summary>
        Public Property ParentID As Integer
    End Class

    Public Class BookVaultImage
        ''' <summary>
        ''' Holds the ID of a folder row in the BookVault table.
        ''' </summary>
        Public Property BookVaultListingID As Integer
        Public Property FileName As String
        Public Property RelativePath As String
        Public Property PageNumber As Integer
    End Class

    Public Class HistoricalIndexListing
        Public Property Name As String
        ''' <summary>
        ''' 0 marks a root folder, as in GetHistoricalFolderID.
        ''' </summary>
        Public Property ParentID As Integer
    End Class

    Public Class HistoricalIndexImage
        ''' <summary>
        ''' Holds the ID of a HistoricalIndexListings row.
        ''' </summary>
        Public Property IndexListingID As Integer
        Public Property FileName As String
        Public Property RelativePath As String
        Public Property PageNumber As Integer
    End Class

End Namespace
