''' <summary>
''' Collects the bride or the groom of a marriage license and builds its MarriageParties row.
''' </summary>
Public Class MarriagePartiesValidator

    ''' <summary>
    ''' Groom is 1 and Bride is 2. A fresh validator's partyType is 0, which matches neither member.
    ''' setType stores the member's number, and Validate copies that number to Type.
    ''' </summary>
    Public Enum Type
        Groom = 1
        Bride = 2
    End Enum

    ''' <summary>
    ''' Stays Nothing until setLicenseID gives it a value, and Validate passes it to LicenseID as it
    ''' is. A party built before its license has an ID therefore carries no license reference.
    ''' </summary>
    Private licenseID As Integer?
    ''' <summary>
    ''' Held as the plain number of a Type member, not as the enum, because that number is what
    ''' Validate puts in the MarriageParty row.
    ''' </summary>
    Private partyType As Integer
    ''' <summary>
    ''' Each text field starts as Nothing and keeps whatever its setter last stored. Nothing ever
    ''' clears them, so if one validator is reused for a second party, any field not set again keeps
    ''' the first party's value.
    ''' </summary>
    Private firstName As String
    Private middleName As String
    Private lastName As String
    Private suffix As String
    Private altFirstName As String
    Private altMiddleName As String
    Private altLastName As String
    Private ssn As String
    Private birthName As String
    Private maidenName As String
    Private pob As String
    Private birthplace As String
    Private street As String
    Private city As String
    Private state As String
    Private zip As String
    Private residenceCounty As String
    Private prevMarriageLocation As String
    Private approximateEndDate As String
    Private felonyLocation As String
    Private courtType As String
    Private proofDescription As String
    Private birthCounty As String
    Private birthCity As String
    Private telephoneNumber As String
    Private emailAddress As String
    Private previousPartner As String
    ''' <summary>
    ''' These are stored as text and cut to TEXT_LENGTH like the names, even though several are
    ''' named as IDs or counts. Nothing here checks that they hold numbers.
    ''' </summary>
    Private proofTypeID As String
    Private raceID As String
    Private endReasonID As String
    Private marriageCount As String
    Private college As String
    Private education As String
    Private gender As String
    Private proofAge As String
    Private classification As String
    ''' <summary>
    ''' Dates of birth and ending are kept as text, so DateOrDefault's default date never applies to
    ''' them. A blank value stays blank, and a long one is cut to 100 characters.
    ''' </summary>
    Private dob As String
    Private dateEnded As String
    ''' <summary>
    ''' Each flag defaults to False, so a flag whose setter is never called goes into the row as
    ''' False.
    ''' </summary>
    Private hasFelonyConviction As Boolean
    Private isFirstMarriage As Boolean
    Private otherNotMarried As Boolean
    Private voluntaryContribution As Boolean
    Private eitherMarried As Boolean
    Private relatedToApplicant As Boolean
    Private delinquentSupport As Boolean
    Private divorcedLast30 As Boolean

    Public Sub setLicenseID(ByVal value As Integer?)
        licenseID = value
    End Sub

    Public Sub setType(ByVal value As Type)
        partyType = value
    End Sub

    ''' <summary>
    ''' CutToColumn keeps a value of up to TEXT_LENGTH (100) characters unchanged. A 130-character
    ''' name keeps its first 100, and when logChanges is True an Invalid_Entry copy of log saying
    ''' "FirstName is longer than 100 characters" is added to logs. Nothing stays Nothing.
    ''' </summary>
    Public Sub setFirstName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        firstName = CutToColumn(value, TEXT_LENGTH, "FirstName", logChanges, logs, log)
    End Sub

    ''' <summary>
    ''' Each setter passes its own column name to CutToColumn, and that name is the one the log
    ''' entry's text reports. A setter copied without changing the name would report the wrong
    ''' field.
    ''' </summary>
    Public Sub setMiddleName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        middleName = CutToColumn(value, TEXT_LENGTH, "MiddleName", logChanges, logs, log)
    End Sub

    Public Sub setLastName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        lastName = CutToColumn(value, TEXT_LENGTH, "LastName", logChanges, logs, log)
    End Sub

    Public Sub setSuffix(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        suffix = CutToColumn(value, TEXT_LENGTH, "Suffix", logChanges, logs, log)
    End Sub

    Public Sub setAltFirstName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        altFirstName = CutToColumn(value, TEXT_LENGTH, "AltFirstName", logChanges, logs, log)
    End Sub

    Public Sub setAltMiddleName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        altMiddleName = CutToColumn(value, TEXT_LENGTH, "AltMiddleName", logChanges, logs, log)
    End Sub

    Public Sub setAltLastName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        altLastName = CutToColumn(value, TEXT_LENGTH, "AltLastName", logChanges, logs, log)
    End Sub

    ''' <summary>
    ''' The SSN gets the same 100-character cut as the names, and nothing here checks its format.
    ''' </summary>
    Public Sub setSSN(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ssn = CutToColumn(value, TEXT_LENGTH, "SSN", logChanges, logs, log)
    End Sub

    Public Sub setBirthName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        birthName = CutToColumn(value, TEXT_LENGTH, "BirthName", logChanges, logs, log)
    End Sub

    Public Sub setMaidenName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        maidenName = CutToColumn(value, TEXT_LENGTH, "MaidenName", logChanges, logs, log)
    End Sub

    Public Sub setPOB(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        pob = CutToColumn(value, TEXT_LENGTH, "POB", logChanges, logs, log)
    End Sub

    Public Sub setBirthplace(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        birthplace = CutToColumn(value, TEXT_LENGTH, "Birthplace", logChanges, logs, log)
    End Sub

    Public Sub setStreet(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        street = CutToColumn(value, TEXT_LENGTH, "Street", logChanges, logs, log)
    End Sub

    Public Sub setCity(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        city = CutToColumn(value, TEXT_LENGTH, "City", logChanges, logs, log)
    End Sub

    ''' <summary>The state, kept as text.</summary>
    Public Sub setState(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' The text is cut and stored with no lookup. MarriageLicensesValidator's MailToState, by
        ' contrast, holds a States row ID as an Integer.
        state = CutToColumn(value, TEXT_LENGTH, "State", logChanges, logs, log)
    End Sub

    Public Sub setZip(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' The zip uses BOOK_PAGE_ZIP_LENGTH (20). A 25-character value keeps its first 20
        ' characters and, when logChanges is True, logs "Zip is longer than 20 characters".
        zip = CutToColumn(value, BOOK_PAGE_ZIP_LENGTH, "Zip", logChanges, logs, log)
    End Sub

    Public Sub setResidenceCounty(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        residenceCounty = CutToColumn(value, TEXT_LENGTH, "ResidenceCounty", logChanges, logs, log)
    End Sub

    Public Sub setPrevMarriageLocation(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        prevMarriageLocation = CutToColumn(value, TEXT_LENGTH, "PrevMarriageLocation", logChanges, logs, log)
    End Sub

    Public Sub setApproximateEndDate(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' The approximate end date is free text cut to 100 characters, not parsed as a date.
        approximateEndDate = CutToColumn(value, TEXT_LENGTH, "ApproximateEndDate", logChanges, logs, log)
    End Sub

    Public Sub setFelonyLocation(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        felonyLocation = CutToColumn(value, TEXT_LENGTH, "FelonyLocation", logChanges, logs, log)
    End Sub

    Public Sub setCourtType(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        courtType = CutToColumn(value, TEXT_LENGTH, "CourtType", logChanges, logs, log)
    End Sub

    Public Sub setProofDescription(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        proofDescription = CutToColumn(value, TEXT_LENGTH, "ProofDescription", logChanges, logs, log)
    End Sub

    Public Sub setBirthCounty(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        birthCounty = CutToColumn(value, TEXT_LENGTH, "BirthCounty", logChanges, logs, log)
    End Sub

    Public Sub setBirthCity(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        birthCity = CutToColumn(value, TEXT_LENGTH, "BirthCity", logChanges, logs, log)
    End Sub

    Public Sub setTelephoneNumber(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' The telephone number and, below, the email address are only cut to 100 characters;
        ' neither is checked for format.
        telephoneNumber = CutToColumn(value, TEXT_LENGTH, "TelephoneNumber", logChanges, logs, log)
    End Sub

    Public Sub setEmailAddress(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        emailAddress = CutToColumn(value, TEXT_LENGTH, "EmailAddress", logChanges, logs, log)
    End Sub

    Public Sub setPreviousPartner(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        previousPartner = CutToColumn(value, TEXT_LENGTH, "PreviousPartner", logChanges, logs, log)
    End Sub

    ''' <summary>The one-argument setters get no logs, so a value too long is cut without an entry.</summary>
    Public Sub setProofTypeID(ByVal value As String)
        ' Called with only the value and the length, so CutToColumn's optional fieldName,
        ' logChanges, logs and log keep their defaults.
        proofTypeID = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setRaceID(ByVal value As String)
        raceID = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setEndReasonID(ByVal value As String)
        endReasonID = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setMarriageCount(ByVal value As String)
        marriageCount = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setCollege(ByVal value As String)
        college = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setEducation(ByVal value As String)
        education = CutToColumn(value, TEXT_LENGTH)
    End Sub

    ''' <summary>
    ''' Gender is text cut to 100 characters. It neither sets nor checks partyType; the Groom or
    ''' Bride choice comes only from setType.
    ''' </summary>
    Public Sub setGender(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        gender = CutToColumn(value, TEXT_LENGTH, "Gender", logChanges, logs, log)
    End Sub

    Public Sub setProofAge(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        proofAge = CutToColumn(value, TEXT_LENGTH, "ProofAge", logChanges, logs, log)
    End Sub

    Public Sub setClassification(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        classification = CutToColumn(value, TEXT_LENGTH, "Classification", logChanges, logs, log)
    End Sub

    ''' <summary>
    ''' DOB is cut like the ID fields above, with no date parsing and no default.
    ''' </summary>
    Public Sub setDOB(ByVal value As String)
        dob = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setDateEnded(ByVal value As String)
        dateEnded = CutToColumn(value, TEXT_LENGTH)
    End Sub

    ''' <summary>
    ''' Unlike the flag setters after it, this one takes only the value.
    ''' </summary>
    Public Sub setHasFelonyConviction(ByVal value As Boolean)
        hasFelonyConviction = value
    End Sub

    Public Sub setIsFirstMarriage(ByVal value As Boolean, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' The flag is stored as given. No flag is ever cut or logged.
        isFirstMarriage = value
    End Sub

    Public Sub setOtherNotMarried(ByVal value As Boolean, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        otherNotMarried = value
    End Sub

    Public Sub setVoluntaryContribution(ByVal value As Boolean, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        voluntaryContribution = value
    End Sub

    Public Sub setEitherMarried(ByVal value As Boolean, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        eitherMarried = value
    End Sub

    Public Sub setRelatedToApplicant(ByVal value As Boolean, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        relatedToApplicant = value
    End Sub

    Public Sub setDelinquentSupport(ByVal value As Boolean, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        delinquentSupport = value
    End Sub

    Public Sub setDivorcedLast30(ByVal value As Boolean, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        divorcedLast30 = value
    End Sub

    ''' <summary>Returns a new MarriageParty holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.MarriageParty
        ' Always returns a new MarriageParty, never Nothing. This differs from
        ' MarriageWitnessesValidator, so a party with no name set still yields a row whose text
        ' fields are Nothing. No field is reset, so calling this twice gives two rows with equal
        ' values.
        Return New ConversionStorage.Domain.MarriageParty With {.LicenseID = licenseID, .Type = partyType,
            .FirstName = firstName, .MiddleName = middleName, .LastName = lastName, .Suffix = suffix,
            .AltFirstName = altFirstName, .AltMiddleName = altMiddleName, .AltLastName = altLastName, .SSN = ssn,
            .BirthName = birthName, .MaidenName = maidenName, .POB = pob, .Birthplace = birthplace, .Street = street,
            .City = city, .State = state, .Zip = zip, .ResidenceCounty = residenceCounty,
            .PrevMarriageLocation = prevMarriageLocation, .ApproximateEndDate = approximateEndDate,
            .FelonyLocation = felonyLocation, .CourtType = courtType, .ProofDescription = proofDescription,
            .BirthCounty = birthCounty, .BirthCity = birthCity, .TelephoneNumber = telephoneNumber,
            .EmailAddress = emailAddress, .PreviousPartner = previousPartner, .ProofTypeID = proofTypeID,
            .RaceID = raceID, .EndReasonID = endReasonID, .MarriageCount = marriageCount, .College = college,
            .Education = education, .Gender = gender, .ProofAge = proofAge, .Classification = classification,
            .DOB = dob, .DateEnded = dateEnded, .HasFelonyConviction = hasFelonyConviction,
            .IsFirstMarriage = isFirstMarriage, .OtherNotMarried = otherNotMarried,
            .VoluntaryContribution = voluntaryContribution, .EitherMarried = eitherMarried,
            .RelatedToApplicant = relatedToApplicant, .DelinquentSupport = delinquentSupport,
            .DivorcedLast30 = divorcedLast30}
    End Function

End Class
