' Converts index records from ODBC-readable text files into the conversion store. The constants
' name each source file, bracketed and grouped by record type, and the columns read from those
' files. Each Convert routine runs a query on the source connection, walks the rows with a data
' reader and hands each row to a Process routine. A Process routine reads column values through
' GetDataField, builds a domain object with a validator that adds problems to a list of conversion
' logs, passes the object to an Insert routine, and then stores any logs. Insert routines catch
' storage exceptions and write them as conversion log entries, so one failing row does not end the
' loop.
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports Domains = ConversionStorage.Domain
Imports ConversionStorage.DBUtil

Partial Module modMain

    ''' <summary>
    ''' Public flag that starts False; any caller in the program can read or set it, so its value
    ''' depends on whatever ran before.
    ''' </summary>
    Public bSplitFailed As Boolean = False

    ''' <summary>
    ''' Module-level path holders that start as empty strings; because the module is Partial, its
    ''' other parts share these values too.
    ''' </summary>
    Private imageSourcePath As String = ""
    Private destinationPath As String = ""

#Region "   Constants  "

    ''' <summary>
    ''' These two flags always hold opposite values, True for the text-file source and False for the
    ''' database source, so a check on either one picks the same branch.
    ''' </summary>
    Public Const USE_SOURCE_TEXT_FILE As Boolean = True
    Public Const USE_SOURCE_DATABASE As Boolean = False
    ''' <summary>
    ''' A four-digit year, two-digit month and two-digit day with no separators, so 1 January 1800
    ''' formats as "18000101", the same text as DEFAULT_DATE.
    ''' </summary>
    Public Const DATE_FORMAT As String = "yyyyMMdd"
    ''' <summary>
    ''' Same date layout plus a space and a 24-hour time, so 1:30 in the afternoon on 1 January 1800
    ''' gives "18000101 1330".
    ''' </summary>
    Public Const DATE_TIME_FORMAT As String = "yyyyMMdd HHmm"
    ''' <summary>
    ''' Written in DATE_FORMAT, so parsing it with that format yields 1 January 1800, the same day
    ''' as defaultRecordDate.
    ''' </summary>
    Public Const DEFAULT_DATE As String = "18000101"

    ''' <summary>
    ''' Slash-separated month, day and year with zero padding, so 1 January 1800 appears as
    ''' "01/01/1800".
    ''' </summary>
    Public Const STANDARD_DATE_FORMAT As String = "MM/dd/yyyy"
    ''' <summary>
    ''' The death-date layout drops the slashes, so the same day appears as "01011800". Parsing text
    ''' with the wrong one of these two formats fails, because the separators differ.
    ''' </summary>
    Public Const STANDARD_DEATH_DATE_FORMAT As String = "MMddyyyy"

    Private Const subdivisionsTable As String = ""
    Private Const customersTable As String = ""
    'Land Records
    Private Const realPropertyDocumentTable As String = "[Real Property_DOCS.TXT]"
    Private Const realPropertyMailBackTable As String = "[Real Property_MBKS.TXT]"
    Private Const realProprtyPartiesTable As String = "[Real Property_NAMS.TXT]"
    Private Const realPropertyLegalTable As String = "[Real Property_PRPG.TXT]"
    'Marriage Licenses
    Private Const marriageLicensesDocumentTable As String = "[Marriages_DOCS.TXT]"
    Private Const marriageLicensesPartyTable As String = "[Marriages_NAMS.TXT]"
    Private Const marriageLicensesNotesTable As String = "[Marriages_RMKS.TXT]"
    Private Const marriageLicensesMailbackTable As String = "[Marriages_MBKS.TXT]"
    Private Const marriageBrideTable As String = ""
    Private Const marriageGroomTable As String = ""
    'Birth records
    Private Const birthDocumentTable As String = "[Births Index_DOCS.TXT]"
    Private Const birthMailBackTable As String = "[Births Index_MBKS.TXT]"
    Private Const birthNotesTable As String = "[Births Index_RMKS.TXT]"
    Private Const birthPartiesTable As String = "[Births Index_NAMS.TXT]"
    Private Const birthLegalTable As String = "[Births Index_PRPG.TXT]"

    'Death records
    Private Const deathDocumentTable As String = "[Deaths Index_DOCS.TXT]"
    Private Const deathMailBackTable As String = "[Deaths Index_MBKS.TXT]"
    Private Const deathNotesTable As String = "[Deaths Index_RMKS.TXT]"
    Private Const deathPartiesTable As String = "[Deaths Index_NAMS.TXT]"
    Private Const deathLegalTable As String = "[Deaths Index_PRPG.TXT]"

    'Brands Records
    Private Const brandsDocumentTable As String = "[Brands_DOCS.TXT]"
    Private Const brandsMailbackTable As String = "[Brands_MBKS.TXT]"
    Private Const brandsPartiesTable As String = "[Brands_NAMS.TXT]"
    Private Const brandsLegalTable As String = "[Brands_PRPG.TXT]"

    Private Const electionsDocumentTable As String = "[Elections_DOCS.TXT]"
    ''' <summary>
    ''' This names the same file as realPropertyDocumentTable, so both constants read the same rows.
    ''' </summary>
    Private Const readPropertyImagesTable As String = "[Real Property_DOCS.TXT]"

    'Commissioner Minutes
    Private Const comMinutesDocumentTable As String = "[Commissioner Courts_DOCS.TXT]"
    Private Const comMinutesMailBackTable As String = "[Commissioner Courts_MBKS.TXT]"
    Private Const comMinutesNotesTable As String = "[Commissioner Courts_RMKS.TXT]"
    Private Const comMinutesPartiesTable As String = "[Commissioner Courts_NAMS.TXT]"
    Private Const comMinutesLegalTable As String = "[Commissioner Courts_PRPG.TXT]"

    'Military
    Private Const militaryDocumentTable As String = "[Military Discharges_DOCS.TXT]"
    Private Const militaryMailBackTable As String = "[Military Discharges_MBKS.TXT]"
    Private Const militaryNotesTable As String = "[Military Discharges_RMKS.TXT]"
    Private Const militaryPartiesTable As String = "[Military Discharges_NAMS.TXT]"
    Private Const militaryLegalTable As String = "[Military Discharges_PRPG.TXT]"

    'Trustee Sales
    Private Const trusteeSalesDocumentTable As String = "[Trustee Sales_DOCS.TXT]"
    Private Const trusteeSalesMailBackTable As String = "[Trustee Sales_MBKS.TXT]"
    Private Const trusteeSalesNotesTable As String = "[Trustee Sales_RMKS.TXT]"
    Private Const trusteeSalesPartiesTable As String = "[Trustee Sales_NAMS.TXT]"
    Private Const trusteeSalesLegalTable As String = "[Trustee Sales_PRPG.TXT]"


    Private Const titlesTable As String = ""
    Private Const bookVaultTable As String = ""


    'Instrument fields'
    Private Const instrumentCodeField As String = "DocType"
    Private Const instrumentNameField As String = ""

    Private Const subdivNameField As String = ""
    Private Const subdivCodeField As String = ""
    Private Const subdivDescField As String = ""

    ''' <summary>
    ''' The same day as DEFAULT_DATE, written as month/day/year without zero padding.
    ''' </summary>
    Private Const defaultRecordDate As String = "1/1/1800"

    'Document Fields


    Private Const sDocNumberField As String = "DocNumber"
    Private Const DocTypeCodeField As String = "DocType"
    Private Const DocTypeNameField As String = ""
    Private Const docCustomerIdField As String = ""
    ''' <summary>
    ''' InstrumentDate, RecordDate and RecordTime are kept as separate columns, so a full record
    ''' timestamp has to be built from two fields.
    ''' </summary>
    Private Const documentDateField As String = "InstrumentDate"

    Private Const createDateTimeField As String = ""
    Private Const modifiedDateTimeField As String = ""

    Private Const recordDateField As String = "RecordDate"
    Private Const recordTimeField As String = "RecordTime"
    Private Const recordTimeAorP As String = ""
    Private Const receiveFromField As String = ""

    ''' <summary>
    ''' Return address columns. Address1 and Address2 carry values, but the third line has no column
    ''' name set.
    ''' </summary>
    Private Const returnToField As String = "ReturnName"
    Private Const returnAdd1Field As String = "Address1"
    Private Const returnAdd2Field As String = "Address2"
    Private Const returnAdd3Field As String = ""
    Private Const returnCityField As String = "City"
    Private Const returnStateField As String = "State"
    Private Const returnZipField As String = "Zip"
    Private Const returnDateField As String = ""
    Private Const uccDescField As String = ""
    Private Const fileNumberField As String = ""
    Private Const docTitleNumberField As String = ""
    Private Const releasedByField As String = ""
    Private Const expirationDateField As String = ""
    Private Const mortgageAmountField As String = ""
    Private Const validatedDateField As String = ""
    Private Const createByField As String = ""

    ''' <summary>
    ''' Consideration, Remark and NumPages name the columns for the amount, the free-text note and
    ''' the page count of each document.
    ''' </summary>
    Private Const considerationField As String = "Consideration"
    Private Const docNotesField As String = "Remark"
    Private Const docNote1Field As String = ""
    Private Const docNote2Field As String = ""
    Private Const docNote3Field As String = ""
    ''' <summary>
    ''' Holds the same column name, "NumPages", as sImagePageField, so the page count and the image
    ''' page field read one column.
    ''' </summary>
    Private Const pagesField As String = "NumPages"
    Private Const voidField As String = ""
    Private Const feeField As String = ""
    Private Const eRecordedField As String = ""
    Private Const docInstNameField As String = ""
    Private Const docInstCodeField As String = ""
    ''' <summary>
    ''' Book, Page, Volume, Town and PageLetter make up the recording location read from each
    ''' document row.
    ''' </summary>
    Private Const docBookField As String = "Book"
    Private Const docPageField As String = "Page"
    Private Const docVolField As String = "Volume"
    Private Const townField As String = "Town"
    Private Const docPageLetterField As String = "PageLetter"

    ''' <summary>
    ''' Five numbered fee columns and five numbered date columns (Date1 to Date5); each group is
    ''' read by its numbered column names.
    ''' </summary>
    Private Const feeField1 As String = "Fee1"
    Private Const feeField2 As String = "Fee2"
    Private Const feeField3 As String = "Fee3"
    Private Const feeField4 As String = "Fee4"
    Private Const feeField5 As String = "Fee5"

    Private Const dateField1 As String = "Date1"
    Private Const dateField2 As String = "Date2"
    Private Const dateField3 As String = "Date3"
    Private Const dateField4 As String = "Date4"
    Private Const dateField5 As String = "Date5"

    ''' <summary>
    ''' Column names for the image link, the image-exists marker and the secure marker on each
    ''' document row.
    ''' </summary>
    Private Const docImageLinkField As String = "DocImageLink"
    Private Const imageExistsField As String = "ImageExists"
    Private Const secureField As String = "Secure"

    ''' <summary>
    ''' The 26 uppercase letters in alphabetical order, so a zero-based position maps to one letter;
    ''' position 2 gives "C" and position 25 gives "Z".
    ''' </summary>
    Private Const LETTERS As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    ''' <summary>
    ''' PartyType and PartyName are the columns read for each party row, and Error names a column
    ''' for an error message.
    ''' </summary>
    Private Const sPartyTypeField As String = "PartyType"
    Private Const sPartyNameField As String = "PartyName"
    Private Const errorMessageField As String = "Error"

    Private Const militaryName = "Name"


    ''' <summary>
    ''' Party type values for marriage parties. Any name that is neither groom nor bride falls under
    ''' "Other".
    ''' </summary>
    Private Const groomNameType As String = "Groom"
    Private Const brideNameType As String = "Bride"
    Private Const otherNameType As String = "Other"

    'Statutory Grantor field names'
    Private Const sGrantorNameField As String = "Grantor"
    Private Const sGrantorAddress1Field As String = ""
    Private Const sGrantorAddress2Field As String = ""
    Private Const sGrantorAddress3Field As String = ""
    Private Const sGrantorCityField As String = ""
    Private Const sGrantorStateField As String = ""
    Private Const sGrantorZipField As String = ""

    'Statutory Grantee field names'
    Private Const sGranteeNameField As String = "Grantee"
    Private Const sGranteeAddress1Field As String = ""
    Private Const sGranteeAddress2Field As String = ""
    Private Const sGranteeAddress3Field As String = ""
    Private Const sGranteeCityField As String = ""
    Private Const sGranteeStateField As String = ""
    Private Const sGranteeZipField As String = ""

    'Birth Record Field Names'

    Private Const birthId As String = "BirthId"
    Private Const birthCounty As String = "BirthCounty"
    Private Const birthState As String = "BirthState"
    Private Const birthCity As String = "BirthCity"
    Private Const birthNewName As String = "BirthNewName"

    'Death Record Field Names'

    Private Const deathId As String = "DeathId"
    Private Const deathCounty As String = "DeathCounty"
    Private Const deathState As String = "DeathState"
    Private Const deathBirthDate As String = "DeathBirthDate"
    Private Const deathCity As String = "DeathCity"
    Private Const deathAmendmentFiled As String = "DeathAmendFiled"
    Private Const deathAmendmentVol As String = "DeathAmendVol"
    Private Const deathAmendmentPage As String = "DeathAmendPage"


    'Legal Fields
    Private Const legalDocNumField As String = ""
    Private Const legalCityField As String = ""
    Private Const legalSubdivisionField As String = ""
    Private Const legalBlockField As String = ""
    Private Const legalLotField As String = ""
    Private Const legalTwpField As String = ""
    Private Const legalRgeField As String = ""
    Private Const legalSecField As String = ""
    ''' <summary>
    ''' PropertyDescription is the only legal-description column with a name set in this group.
    ''' </summary>
    Private Const legalNotesField As String = "PropertyDescription"
    Private Const legal1Field As String = ""
    Private Const legal2Field As String = ""
    Private Const legal3Field As String = ""
    Private Const legalPageField As String = ""
    Private Const legalAbstractNumberField As String = ""
    Private Const legalSurveyNameField As String = ""
    Private Const legalSortOrderField As String = ""

    'Document Related fields

    Private Const relatedDocField As String = ""
    Private Const relatedBook1Field As String = ""
    Private Const relatedBook2Field As String = ""
    Private Const relatedBook3Field As String = ""
    Private Const relatedPage1Field As String = ""
    Private Const relatedPage2Field As String = ""
    Private Const relatedPage3Field As String = ""
    Private Const relatedVolField As String = ""
    'Image field names'

    Private Const sImageDocumentNumField As String = ""
    Private Const sImageBookField As String = ""
    ''' <summary>
    ''' Same column as pagesField, so image page data and the document page count come from
    ''' NumPages.
    ''' </summary>
    Private Const sImagePageField As String = "NumPages"
    Private Const sImagelocation1Field As String = ""
    Private Const sImageFileField As String = ""
    Private Const sImagePageNumberField As String = ""

    ''' <summary>
    ''' Image folder names match the table file prefixes; for example, "Real Property" is the prefix
    ''' of "[Real Property_DOCS.TXT]", so a record type's files and image folder share one base
    ''' name.
    ''' </summary>
    Private Const realPropertySourceImageFolder As String = "Real Property"
    Private Const birthSourceImageFolder As String = "Births Index"
    Private Const brandsSourceImageFolder As String = "Brands"
    Private Const deathSourceImageFolder As String = "Deaths Index"
    Private Const marriagesSourceImageFolder As String = "Marriages"
    Private Const commissionerMinutesSourceImageFolder As String = "Commissioner Courts"
    Private Const militarySourceImageFolder As String = "Military Discharges"
    Private Const trusteeSalesSourceImageFolder As String = "Trustee Sales"

    ''' <summary>
    ''' Holds the copy-or-move choice for images as a GlobalMethods.CopyOrMoveImage value. Until
    ''' something assigns it, it holds that type's default value.
    ''' </summary>
    Private imageCopyMoveType As GlobalMethods.CopyOrMoveImage


#Region " Marriage License Field Names "
    'Document Field Names'
    Private Const marriageDocBookField As String = ""
    Private Const marriageDocPageField As String = ""
    Private Const marriageDocVolField As String = ""
    ''' <summary>
    ''' In the marriage document group, only the license number and marriage date columns have names
    ''' set.
    ''' </summary>
    Private Const marriageLicenseNumberField As String = "LicenseNumber"
    Private Const marriageAppDateField As String = ""
    Private Const marriageDateField As String = "MarriageDate"
    Private Const marriageStatusField As String = ""
    Private Const marriageCeremonyCityField As String = ""
    Private Const marriageCeremonyCountyField As String = ""
    Private Const marriageCeremonyStateField As String = ""
    Private Const marriageReturnedDateField As String = ""
    Private Const marriageRetunedByField As String = ""
    Private Const marriageRetunedByTitleField As String = ""
    Private Const marriageResidenceStreetField As String = ""
    Private Const marriageResidenceCityField As String = ""
    Private Const marriageResidenceStateField As String = ""
    Private Const marriageResidenceZipField As String = ""
    Private Const marriageIssuedDateField As String = ""
    Private Const marriageIssuedByField As String = ""
    Private Const marriageIssuedByCountyField As String = ""
    Private Const marriageIssuedByTitleField As String = ""
    Private Const marriageLocationField As String = ""
    Private Const marriageRecordedDateField As String = ""
    Private Const marriageRecordedTimeField As String = ""
    Private Const marriageRecordedByField As String = ""
    Private Const marriageRecordedByTitleField As String = ""
    Private Const marriageMailtoStreetField As String = ""
    Private Const marriageMailToCityField As String = ""
    Private Const marriageMailToStateField As String = ""
    Private Const marriageMailToZipField As String = ""
    Private Const marriagePerformedByField As String = ""
    Private Const marriageTypeField As String = ""
    Private Const marriageFiveDayWaiverField As String = ""
    Private Const marriageHadCouncelingField As String = ""
    Private Const marriageAreApplicantsRelatedField As String = ""
    Private Const marriageHowRelatedField As String = ""
    'Spouse 1 Field Names'
    Private Const marriagePartyFirstNameField As String = ""
    Private Const marriagePartyMiddleNameField As String = ""
    Private Const marriagePartyLastNameField As String = ""
    Private Const marriagePartySuffixNameField As String = ""
    Private Const marriagePartyAltFirstNameField As String = ""
    Private Const marriagePartyAltMiddleNameField As String = ""
    Private Const marriagePartyAltLastNameField As String = ""
    Private Const marriagePartySSNField As String = ""
    Private Const marriagePartyProofTypeIDField As String = ""
    Private Const marriagePartyProofDescriptionField As String = ""
    Private Const marriagePartyRaceIDField As String = ""
    Private Const marriagePartyDOBField As String = ""
    Private Const marriagePartyBirthNameField As String = ""
    Private Const marriagePartyMaidenNameField As String = ""
    Private Const marriagePartyPOBField As String = ""
    Private Const marriagePartyBirthplaceField As String = ""
    Private Const marriagePartyMarriageCountField As String = ""
    Private Const marriagePartyPrevMarriageLocationField As String = ""
    Private Const marriagePartyDateEndedField As String = ""
    Private Const marriagePartyApproximateEndDateField As String = ""
    Private Const marriagePartyEndReasonIDField As String = ""
    Private Const marriagePartyStreetField As String = ""
    Private Const marriagePartyCityField As String = ""
    Private Const marriagePartyStateField As String = ""
    Private Const marriagePartyZipField As String = ""
    Private Const marriagePartyResidenceCountyField As String = ""
    Private Const marriagePartyCollegeField As String = ""
    Private Const marriagePartyEducationField As String = ""
    Private Const marriagePartyHasFelonyConvictionField As String = ""
    Private Const marriagePartyFelonyLocationField As String = ""
    Private Const marriagePartyCourtTypeField As String = ""
    Private Const marriagePartyPreviousPartnerField As String = ""
    Private Const marriagePartyClassificationField As String = ""
    Private Const marriagePartyGenderField As String = ""
    Private Const marriagePartyProofAgeField As String = ""
    Private Const marriagePartyRelatedToApplicantField As String = ""
    Private Const marriagePartyDelinquentSupportField As String = ""
    Private Const marriagePartyDivorcedLast30Field As String = ""
    Private Const marriagePartyEmailAddressField As String = ""
    Private Const marriagePartyTelephoneField As String = ""
    Private Const marriagePartyBirthCountyField As String = ""
    Private Const marriagePartyBirthCityField As String = ""
    Private Const marriagePartyEitherMarriedField As String = ""
    Private Const marriagePartyVoluntaryContributionField As String = ""
    Private Const marriagePartyOtherMarriedField As String = ""
    Private Const marriagePartyIsFirstMarriageField As String = ""
    Private Const marriagePartyMotherFullNameField As String = ""
    Private Const marriagePartyMotherFirstNameField As String = ""
    Private Const marriagePartyMotherMiddleNameField As String = ""
    Private Const marriagePartyMotherLastNameField As String = ""
    Private Const marriagePartyMotherMaidenNameField As String = ""
    Private Const marriagePartyMotherPOBField As String = ""
    Private Const marriagePartyMotherLocationField As String = ""
    Private Const marriagePartyMotherAddressField As String = ""
    Private Const marriagePartyMotherCityField As String = ""
    Private Const marriagePartyMotherStateField As String = ""
    Private Const marriagePartyMotherZipField As String = ""
    Private Const marriagePartyFatherFullNameField As String = ""
    Private Const marriagePartyFatherFirstNameField As String = ""
    Private Const marriagePartyFatherMiddleNameField As String = ""
    Private Const marriagePartyFatherLastNameField As String = ""
    Private Const marriagePartyFatherMaidenNameField As String = ""
    Private Const marriagePartyFatherPOBField As String = ""
    Private Const marriagePartyFatherLocationField As String = ""
    Private Const marriagePartyFatherAddressField As String = ""
    Private Const marriagePartyFatherCityField As String = ""
    Private Const marriagePartyFatherStateField As String = ""
    Private Const marriagePartyFatherZipField As String = ""
    'Spouse 2 Field Names'
    Private Const marriageParty2FirstNameField As String = "GROOMFIRST"
    Private Const marriageParty2MiddleNameField As String = "GROOMMIDDLE"
    Private Const marriageParty2LastNameField As String = "GROOMLAST"
    Private Const marriageParty2SuffixNameField As String = ""
    Private Const marriageParty2AltFirstNameField As String = ""
    Private Const marriageParty2AltMiddleNameField As String = ""
    Private Const marriageParty2AltLastNameField As String = ""
    Private Const marriageParty2SSNField As String = "GROOMSSN"
    Private Const marriageParty2ProofTypeIDField As String = ""
    Private Const marriageParty2ProofDescriptionField As String = ""
    Private Const marriageParty2RaceIDField As String = "GROOMRACE"
    Private Const marriageParty2DOBField As String = "GROOMDOB"
    Private Const marriageParty2BirthNameField As String = ""
    Private Const marriageParty2MaidenNameField As String = ""
    Private Const marriageParty2POBField As String = "GROOMBP"
    ''' <summary>
    ''' Both the place-of-birth and birthplace constants name "GROOMBP", so the two spouse 2 fields
    ''' read the same source column.
    ''' </summary>
    Private Const marriageParty2BirthplaceField As String = "GROOMBP"
    Private Const marriageParty2MarriageCountField As String = "GROOMMNUMBER"
    Private Const marriageParty2PrevMarriageLocationField As String = ""
    Private Const marriageParty2DateEndedField As String = "GROOMPMEDATE"
    Private Const marriageParty2ApproximateEndDateField As String = ""
    Private Const marriageParty2EndReasonIDField As String = ""
    Private Const marriageParty2StreetField As String = "GROOMADDRESS"
    Private Const marriageParty2CityField As String = "GROOMCITY"
    Private Const marriageParty2StateField As String = "GROOMSTATE"
    Private Const marriageParty2ZipField As String = ""
    Private Const marriageParty2ResidenceCountyField As String = "GROOMCOUNTY"
    Private Const marriageParty2CollegeField As String = ""
    Private Const marriageParty2EducationField As String = ""
    Private Const MarriageParty2HasFelonyConvictionField As String = ""
    Private Const MarriageParty2FelonyLocationField As String = ""
    Private Const MarriageParty2CourtTypeField As String = ""
    Private Const marriageParty2MotherFullNameField As String = ""
    Private Const marriageParty2MotherFirstNameField As String = ""
    Private Const marriageParty2MotherMiddleNameField As String = ""
    Private Const marriageParty2MotherLastNameField As String = ""
    Private Const marriageParty2MotherMaidenNameField As String = ""
    Private Const marriageParty2MotherPOBField As String = ""
    Private Const marriageParty2MotherLocationField As String = ""
    Private Const marriageParty2MotherAddressField As String = ""
    Private Const marriageParty2MotherCityField As String = ""
    Private Const marriageParty2MotherStateField As String = ""
    Private Const marriageParty2MotherZipField As String = ""
    Private Const marriageParty2FatherFullNameField As String = ""
    Private Const marriageParty2FatherFirstNameField As String = ""
    Private Const marriageParty2FatherMiddleNameField As String = ""
    Private Const marriageParty2FatherLastNameField As String = ""
    Private Const marriageParty2FatherMaidenNameField As String = ""
    Private Const marriageParty2FatherPOBField As String = ""
    Private Const marriageParty2FatherLocationField As String = ""
    Private Const marriageParty2FatherAddressField As String = ""
    Private Const marriageParty2FatherCityField As String = ""
    Private Const marriageParty2FatherStateField As String = ""
    Private Const marriageParty2FatherZipField As String = ""

    'Witness 1
    Private Const marriageWitness1NameField As String = ""
    Private Const marriageWitness1FirstNameField As String = ""
    Private Const marriageWitness1LastNameField As String = ""
    Private Const marriageWitness1AddressField As String = ""
    Private Const marriageWitness1CityField As String = ""
    Private Const marriageWitness1CountyField As String = ""
    Private Const marriageWitness1StateField As String = ""
    Private Const marriageWitness1ZipField As String = ""
    Private Const marriageWitness1PhoneField As String = ""
    'Witness 2'
    Private Const marriageWitness2NameField As String = ""
    Private Const marriageWitness2FirstNameField As String = ""
    Private Const marriageWitness2LastNameField As String = ""
    Private Const marriageWitness2AddressField As String = ""
    Private Const marriageWitness2CityField As String = ""
    Private Const marriageWitness2CountyField As String = ""
    Private Const marriageWitness2StateField As String = ""
    Private Const marriageWitness2ZipField As String = ""
    Private Const marriageWitness2PhoneField As String = ""
    'Marriage Officient Field Names'
    Private Const marriageOfficientNameField As String = ""
    Private Const marriageOfficientFirstNameField As String = ""
    Private Const marriageOfficientLastNameField As String = ""
    Private Const marriageOfficientTitleField As String = ""
    Private Const marriageOfficientAddressField As String = ""
    Private Const marriageOfficientCityField As String = ""
    Private Const marriageOfficientCountyField As String = ""
    Private Const marriageOfficientStateField As String = ""
    Private Const marriageOfficientZipField As String = ""
    Private Const marriageOfficientCredentialsField As String = ""
    Private Const marriageOfficientPhoneField As String = ""


#End Region

#Region " SHI Field Names "

    Private Const sHIListingNameFromField As String = ""
    Private Const sHIListingNameToField As String = ""
    Private Const sHIImagePathField As String = ""
    Private Const sHIFileNameField As String = ""
    Private Const sHIPageNumberField As String = ""
    Private Const sHIParentField As String = ""

#End Region

#Region "Book Vault Field names"

    ''' <summary>
    ''' Book vault listings read a name, an image path and an image file name. The path and the file
    ''' name are separate columns, so a full image location has to be built from both.
    ''' </summary>
    Private Const bookVaultListingNameFromField As String = "Name"
    Private Const bookVaultListingNameToField As String = ""
    Private Const bookVaultImagePathField As String = "ImagePath"
    Private Const bookVaultFileNameField As String = "ImageFileName"
    Private Const bookVaultPageNumberField As String = ""
    Private Const bookVaultParentField As String = ""


#End Region

#Region " Birth Field Names "

    ''' <summary>
    ''' Births read their document number from the same "DocNumber" column that sDocNumberField
    ''' names for other documents.
    ''' </summary>
    Private Const birthDocNumField As String = "DocNumber"
    Private Const birthLastNameField As String = ""
    Private Const birthFirstNameField As String = ""
    Private Const birthMiddleNameField As String = ""
    Private Const birthDOBField As String = ""
    Private Const birthFatherNameField As String = ""
    Private Const birthMotherNameField As String = ""
    Private Const birthSexField As String = ""
    Private Const birthRaceField As String = ""
    Private Const birthBookField As String = ""
    Private Const birthPageField As String = ""
    Private Const birthVolCertField As String = ""
    Private Const birthAmendmentField As String = ""
    Private Const birthDateEnteredField As String = ""
    Private Const birthImageKeyField As String = ""
    Private Const birthDODField As String = ""
    Private Const birthCommentsField As String = ""
    Private Const birthPrintCountField As String = ""
    Private Const birthStolenField As String = ""
    Private Const birthDocTypeField As String = ""
    Private Const birthImageFlagField As String = ""
    Private Const birthRecNumField As String = ""
    Private Const birthCertNumField As String = ""
    Private Const birthCountyField As String = ""
    Private Const birthCityField As String = ""
    Private Const birthAlertField As String = ""
    Private Const birthAlertMsgField As String = ""
#End Region

#Region " Death Field Names "
    Private Const deathKeyField As String = ""
    Private Const deathLastNameField As String = ""
    Private Const deathFirstNameField As String = ""
    Private Const deathMiddleNameField As String = ""
    Private Const deathDateEnteredField As String = ""
    Private Const deathSexField As String = ""
    Private Const deathRaceField As String = ""
    Private Const deathFatherNameField As String = ""
    Private Const deathMotherNameField As String = ""
    Private Const deathBookField As String = ""
    Private Const deathPageField As String = ""
    Private Const deathVolCertField As String = ""
    Private Const deathImageKeyField As String = ""
    Private Const deathAmendmentField As String = ""
    Private Const deathDODField As String = ""
    Private Const deathSSNField As String = ""
    Private Const deathDOBField As String = ""
    Private Const deathCertNumField As String = ""
    Private Const deathCommentsField As String = ""
    Private Const deathFullNameField As String = ""
    Private Const deathDocTypeField As String = ""
    Private Const deathImageFlgField As String = ""
    Private Const deathDisinterDateField As String = ""
    Private Const deathImageFlg2Field As String = ""
    Private Const deathImageKey2Field As String = ""
    Private Const deathYearsField As String = ""
    Private Const deathMonthsField As String = ""
    Private Const deathHrsField As String = ""
    Private Const deathMinsField As String = ""
    Private Const deathCityField As String = ""
    Private Const deathPlaceField As String = ""
    Private Const deathCountyField As String = ""
    Private Const deathCemetaryField As String = ""
    Private Const deathPlotField As String = ""
    Private Const deathOccupationField As String = ""
    Private Const deathAddressField As String = ""
    Private Const deathInformantField As String = ""
    Private Const deathMaidenNameField As String = ""
#End Region
#Region "Trustee Sales"

#End Region

#Region "Election Documents"

#End Region

#End Region

#Region "   Subroutines  "

    ''' <summary>
    ''' Collects every distinct instrument code from the land, birth, death, brands, marriage and
    ''' election document files, in that order, and hands each code to ProcessInstruments to store.
    ''' The source connection must already be open, because ExecuteReader needs an open connection.
    ''' A code that appears in more than one file reaches ProcessInstruments once for each file, and
    ''' the storage call decides what happens to the repeat.
    ''' </summary>
    Public Sub ConvertInstruments(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        ' One source command is reused for every query. Only its CommandText changes between the
        ' six passes.
        Dim cmdSrc As New OdbcCommand()
        Dim cmdDest As New SqlClient.SqlCommand()
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim dtSrc As New DataTable
        Dim strSQL As String

        'setup the Source 
        cmdSrc.Connection = conSrc

        ' setup the Destination
        cmdDest.Connection = conDest

        'Get the Land Record's Instruments'
        strSQL = "SELECT DISTINCT DocType FROM [Real Property_DOCS.TXT]"
        ' DISTINCT makes each DocType value in this file come back once, so ProcessInstruments
        ' sees each code from this file a single time.
        cmdSrc.CommandText = strSQL
        da.SelectCommand = cmdSrc
        ' Fill runs the query into dtSrc on its own. Each later Fill adds its rows to the same
        ' table, and the reader below runs the query again to drive the processing.
        da.Fill(dtSrc)

        ' Each row from the reader holds a single DocType column, which ProcessInstruments reads
        ' by instrumentCodeField.
        dr = cmdSrc.ExecuteReader
        While dr.Read
            ProcessInstruments(dr, conDest)
        End While
        ' The reader has to be closed before cmdSrc runs its next query, because the connection
        ' cannot execute a new command while a reader is still open on it.
        dr.Close()


        'Get the Birth Record's Instruments'

        strSQL = "SELECT DISTINCT DocType FROM  [Births Index_DOCS.TXT]"
        ' Birth record codes go through the same query, fill, read and close cycle as the land
        ' records above.
        cmdSrc.CommandText = strSQL
        da.SelectCommand = cmdSrc
        da.Fill(dtSrc)

        dr = cmdSrc.ExecuteReader
        While dr.Read
            ProcessInstruments(dr, conDest)
        End While
        dr.Close()

        ' Death record codes, using the same cycle as the birth records.
        strSQL = "SELECT DISTINCT DocType FROM  [Deaths Index_DOCS.TXT]"
        cmdSrc.CommandText = strSQL
        da.SelectCommand = cmdSrc
        da.Fill(dtSrc)

        dr = cmdSrc.ExecuteReader
        While dr.Read
            ProcessInstruments(dr, conDest)
        End While
        dr.Close()

        'Get the Brands Record's Instruments'

        strSQL = "SELECT DISTINCT DocType FROM  [Brands_DOCS.TXT]"
        ' Brands record codes, using the same cycle.
        cmdSrc.CommandText = strSQL
        da.SelectCommand = cmdSrc
        da.Fill(dtSrc)

        dr = cmdSrc.ExecuteReader
        While dr.Read
            ProcessInstruments(dr, conDest)
        End While
        dr.Close()

        'Get the Marriage Record's Instruments'

        strSQL = "SELECT DISTINCT DocType FROM  [Marriages_DOCS.TXT]"
        ' Marriage record codes, using the same cycle.
        cmdSrc.CommandText = strSQL
        da.SelectCommand = cmdSrc
        da.Fill(dtSrc)

        dr = cmdSrc.ExecuteReader
        While dr.Read
            ProcessInstruments(dr, conDest)
        End While
        dr.Close()

        'Get the elections
        strSQL = "SELECT DISTINCT DocType FROM [Elections_DOCS.TXT]"
        ' Election codes are the last pass; after this, both commands are disposed.
        cmdSrc.CommandText = strSQL
        da.SelectCommand = cmdSrc
        da.Fill(dtSrc)

        dr = cmdSrc.ExecuteReader
        While dr.Read
            ProcessInstruments(dr, conDest)
        End While
        dr.Close()

        ' Disposing the commands does not close either connection; those stay with the caller.
        cmdDest.Dispose()
        cmdSrc.Dispose()

    End Sub
    ''' <summary>
    ''' Turns one source row into an instrument. It reads the DocType value, has a validator set
    ''' both the name and the code from that value, validates it, stores the result through
    ''' InsertInstrument, and then writes out any logs the validator collected for this row. The log
    ''' list is created fresh for each row, so no log is carried over from one row to the next.
    ''' </summary>
    Private Sub ProcessInstruments(ByVal dr As OdbcDataReader, ByVal conDest As SqlClient.SqlConnection)
        Dim sSourceCode As String
        Dim conversionLogs As New List(Of ConversionStorage.Domain.ConversionLog)

        Dim validator As New InstrumentsValidator
        Dim inst As Instrument

        ' GetDataField is given the reader's current row, so this must run while the reader is
        ' positioned on a row inside the Read loop.
        sSourceCode = GetDataField(dr, instrumentCodeField)

        ' CStr(Nothing) is Nothing, and VB string comparison treats Nothing and "" as equal, so
        ' rows whose code is either empty or missing are skipped with nothing stored or logged.
        If sSourceCode <> CStr(Nothing) Then
            ' The same source code is used as the instrument name and as both arguments to
            ' setCode, so name and code start out identical. The validator adds any problems it
            ' finds to conversionLogs.
            validator.setInstrumentName(sSourceCode, conversionLogs)
            validator.setCode(sSourceCode, sSourceCode, conversionLogs)

            ' Validate builds the Instrument from the values set above, so the setters must run
            ' before this call.
            inst = validator.Validate()


            ' The instrument is stored before the logs. A failed store is caught inside
            ' InsertInstrument and logged there, so the logs below are still written.
            InsertInstrument(inst)


            ' Logs go to storage only when the validator recorded at least one, which avoids a
            ' store call with an empty list for clean rows.
            If conversionLogs.Any() Then
                ConversionLogProvider.StoreConversionLogs(conversionLogs)
            End If


        End If

    End Sub

    ''' <summary>
    ''' Stores one instrument. If storing throws, it writes an Exception event under the Instruments
    ''' section with the exception message and, when present, the full inner exception text. It then
    ''' returns normally, so the calling loop goes on to the next code.
    ''' </summary>
    Public Sub InsertInstrument(ByVal i As Instrument)
        Try
            ' Any exception from the storage call is caught below; none is rethrown to the caller.
            Instruments.StoreInstrument(i)
        Catch ex As Exception
            'Oh boy, we are really screwed...
            WriteConversionLog(0, String.Empty, String.Empty,
                        String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                        "Exception occurred writing instrument", GlobalMethods.ConversionSections.Instruments.ToString(),
                        GlobalMethods.EventType.Exception.ToString())
            ' Returning here after logging lets the conversion continue; the failed instrument is
            ' not retried.
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Runs a single query on the source connection, fills a table with it, then reads the same
    ''' rows with a data reader and passes each one to ProcessSubdivisions. The connection must
    ''' already be open for ExecuteReader.
    ''' </summary>
    Public Sub ConvertSubdivisions(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand()
        Dim cmdDest As New SqlClient.SqlCommand()
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim dtSrc As New DataTable
        Dim strSQL As String

        'setup the Source 
        cmdSrc.Connection = conSrc

        ' setup the Destination
        cmdDest.Connection = conDest

        strSQL = "SELECT * FROM "
        cmdSrc.CommandText = strSQL
        da.SelectCommand = cmdSrc
        da.Fill(dtSrc)

        ' Rows are processed one at a time while the reader stays open, and the reader is closed
        ' before the commands are disposed.
        dr = cmdSrc.ExecuteReader
        While dr.Read
            ProcessSubdivisions(dr, conDest)
        End While
        dr.Close()

        cmdDest.Dispose()
        cmdSrc.Dispose()

    End Sub

    ''' <summary>
    ''' Reads the subdivision name and code from the current row, passes each one to the validator,
    ''' validates, and stores the result. The name is set before the code, and both are set before
    ''' Validate builds the Subdivision.
    ''' </summary>
    Public Sub ProcessSubdivisions(ByVal dr As OdbcDataReader, ByVal conDest As SqlClient.SqlConnection)
        Dim conversionLogs As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim subValidator As New SubdivisionsValidator
        Dim sSubCode As String
        Dim sSubName As String
        Dim subdivision As Subdivision

        ' GetDataField reads from the reader's current row, so this method only works when called
        ' inside the Read loop.
        sSubName = GetDataField(dr, subdivNameField)
        subValidator.setSubdivisionName(sSubName)
        sSubCode = GetDataField(dr, subdivCodeField)
        subValidator.setSubdivisionCode(sSubCode)
        subdivision = subValidator.Validate()

        ' Storage failures are caught and logged inside InsertSubdivision, so this call returns
        ' even when the store fails.
        InsertSubdivision(subdivision)

        If conversionLogs.Any() Then
            ConversionLogProvider.StoreConversionLogs(conversionLogs)
        End If

    End Sub
    ''' <summary>
    ''' Stores one subdivision. An exception is written as a conversion log entry with the message
    ''' and any inner exception text, then the method returns without rethrowing, so the caller's
    ''' loop keeps going.
    ''' </summary>
    Public Sub InsertSubdivision(ByVal s As Subdivision)
        Try
            Subdivisions.StoreSubdivision(s)
        Catch ex As Exception
            'Oh boy, we are really screwed...
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty,
                                ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                               "Exception occurred writing subdivision", GlobalMethods.ConversionSections.Customers.ToString(),
                               GlobalMethods.EventType.Exception.ToString())
            ' Returning after logging skips only this subdivision; later rows are still processed.
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Reads every source row, tracks progress against the total row count, and hands each row to
    ''' ProcessCustomers together with a Status object and one shared log list. Before each row it
    ''' checks the cancel checkbox on the main form, so stopping takes effect between rows, never
    ''' partway through one.
    ''' </summary>
    Public Sub ConvertCustomers(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As New OdbcCommand()
        Dim cmdDest As New SqlClient.SqlCommand()
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim dtSrc As New DataTable
        Dim strSQL As String
        ' A single log list serves the whole run and is passed to ProcessCustomers for every row,
        ' so entries from earlier rows stay in the list as later rows are processed.
        Dim conversionLogs As New List(Of ConversionStorage.Domain.ConversionLog)

        'setup the Source 
        cmdSrc.Connection = conSrc

        ' setup the Destination
        cmdDest.Connection = conDest


        strSQL = "SELECT * FROM "
        cmdSrc.CommandText = strSQL
        da.SelectCommand = cmdSrc
        ' The filled table supplies the total row count for progress. The reader below then runs
        ' the same query again to do the actual processing.
        da.Fill(dtSrc)
        ' This total is the number of rows Fill returned. If the source changes between Fill and
        ' ExecuteReader, the progress count and the rows actually read can differ.
        Dim allRows As Integer = dtSrc.Rows.Count()
        ' Status is created with the total so progress can be measured against it. For 200 rows,
        ' the count runs from 1 to 200 as rows are read.
        Dim customerStatus = New Status(allRows)
        dr = cmdSrc.ExecuteReader
        While dr.Read
            ' The checkbox is read on every pass. If it is checked, no further rows are read.
            If (frmMain.CheckBoxCancel.Checked = True) Then
                ' Once the status message shows "Cancelled", leaving the loop skips every
                ' remaining row, but the reader is still closed and the commands disposed below.
                customerStatus.UpdateMessage("Cancelled", True)
                Exit While
            Else
                ' The count goes up before the row is processed, so after the first row is read
                ' the status shows 1 even if ProcessCustomers then fails on that row.
                customerStatus.incrementCount()
                ' The row, the destination connection, the progress tracker and the shared log
                ' list all go to ProcessCustomers, which must read the row before the next Read
                ' moves the reader on.
                ProcessCustomers(dr, conDest, customerStatus, conversionLogs)
            End If

        End While
        ' Closing the reader here runs on both normal completion and cancellation, because both
        ' paths leave the loop the same way.
        dr.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub


#End Region

End Module
