' Moves marriage-license people from a source database into the conversion store: grooms, brides,
' witnesses, an officiant and each party's parents. Each record is built by setting fields one at
' a time on a validator, calling Validate to get the domain object, and passing the result to a
' DataController store method. ProcessMarriagePartiesFromDBTable reads the party rows for one
' license, calls ProcessMarriageParties for each row, and passes the ID it returns to
' ProcessMarriagePartiesParents. Every method adds problems to the caller's shared logs list. All
' of them except processWitnessData write that list through ConversionLogProvider and then clear
' it.
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports System.Data.OleDb
Imports System.Data.Odbc

Partial Module modMain

    ''' <summary>
    ''' Stores the groom twice from one free-text name. First it stores a plain Party row holding
    ''' the full name. Then it splits the name on spaces and stores a validated MarriageParty. The
    ''' conDest parameter is not used here. Any exception becomes one Parties-section log entry, and
    ''' the logs are flushed after the Try whether or not it succeeded.
    ''' </summary>
    Public Sub processGroomPartyOneData(ByVal groomFullName As String, ByVal conDest As SqlConnection, ByVal iDocID As Integer, ByVal docNumToLog As String, ByVal logTemplate As ConversionLog, ByVal logs As List(Of ConversionLog), licenseId As Integer?)
        Dim marriageParties As New List(Of MarriageParty)
        Try
            
            ' process the parties grooms party one data.

            Dim parties As New List(Of Party)

            ' SortOrder 1 and the Groom party type are fixed, so each call adds exactly one groom
            ' Party for the document.
            Dim groom As Party = New Party

            groom.DocumentID = iDocID
            groom.PartyName = groomFullName
            groom.PartyType = GlobalMethods.PartyTypes.Groom
            groom.SortOrder = 1

            parties.Add(groom)

            ' The list always holds the groom at this point, so this check always passes.
            If parties.Any Then
                DataController.Parties.StoreParties(parties)
            End If

            Dim groomValidator As New MarriagePartiesValidator()
            groomValidator.setLicenseID(licenseId)
            groomValidator.setType(MarriagePartiesValidator.Type.Groom)

            ' The first space-separated token is kept in cleanName and later becomes the last
            ' name, so the text is read as last, first, middle. For example, "DOE JOHN" gives last
            ' "DOE", first "JOHN" and middle "". A single token "DOE" leaves first and middle
            ' empty.
            Dim cleanName As String = groomFullName
            Dim firstName As String = ""
            Dim middleName As String = ""
            Dim suffix As String = ""


            ' Only the first space splits the name. A double space leaves a leading space behind:
            ' "DOE  JOHN" gives firstName " JOHN", which the next step splits into first "" and
            ' middle "JOHN".
            If cleanName.Contains(" ") Then
                firstName = cleanName.Substring(cleanName.IndexOf(" ") + 1)
                cleanName = cleanName.Substring(0, cleanName.IndexOf(" "))
            End If

            ' Everything after the second token becomes the middle name. For "DOE JOHN A" that
            ' gives first "JOHN" and middle "A".
            If firstName.Contains(" ") Then
                middleName = firstName.Substring(firstName.IndexOf(" ") + 1)
                firstName = firstName.Substring(0, firstName.IndexOf(" "))
            End If

            ' A space still left in middleName means there are four or more tokens. In that case a
            ' Too_Many_Names entry is always logged, carrying the original full name, whether or
            ' not a suffix is then found.
            If middleName.Contains(" ") Then

                   Dim conversionLog As New ConversionLog
                    conversionLog.DocID = iDocID
                    conversionLog.DocNumber = docNumToLog
                    conversionLog.OriginalValue = String.Empty
                    conversionLog.NewValue = groomFullName
                    conversionLog.Exception = "Groom Name with more than 4 parts"
                    conversionLog.InnerException = String.Empty
                    conversionLog.Comment = "Groom Name Issue"
                    conversionLog.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString()
                    conversionLog.Type = GlobalMethods.EventType.Too_Many_Names.ToString()

                    logs.Add(conversionLog)

                    ' The suffix candidate is the last token. For "DOE JOHN A B JR", middleName is
                    ' "A B JR", so the candidate is "JR".
                    suffix = middleName.Substring(middleName.LastIndexOf(" ") + 1)

                    ' The last token is removed from the middle name only when checkValidSuffix
                    ' accepts it. "JR" leaves middle "A B". With an unaccepted token such as "C",
                    ' the middle name keeps "A B C" and no suffix is set.
                    If checkValidSuffix(suffix) Then
                        groomValidator.setSuffix(suffix, True, logs, logTemplate)
                        middleName = middleName.Substring(0, middleName.LastIndexOf(" "))
                    End If
            End If
            

            'set first name groom name 1
            groomValidator.setFirstName(firstName, True, logs, logTemplate)

            'set middle name
            groomValidator.setMiddleName(middleName, True, logs, logTemplate)

            ' The last name is set last, but the order of these setters does not matter. All of
            ' them fill the validator before Validate runs.
            groomValidator.setLastName(cleanName, True, logs, logTemplate)

            'runs the validation and processes the groom
            Dim groomSpouseOne As New MarriageParty
            ' The object created by New on the line above is replaced by what Validate returns.
            groomSpouseOne = groomValidator.Validate()
            marriageParties.Add(groomSpouseOne)

            'store the groom data
            DataController.MarriageParty.StoreMarriageParties(marriageParties)
        Catch ex As Exception

            Dim conversionLog As New ConversionLog
            conversionLog.DocID = iDocID
            conversionLog.DocNumber = docNumToLog
            conversionLog.OriginalValue = String.Empty
            conversionLog.NewValue = String.Empty
            conversionLog.Exception = ex.Message
            conversionLog.InnerException = String.Empty
            conversionLog.Comment = "Exception occurred writing marriage groom/party two record"
            conversionLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString()
            conversionLog.Type = GlobalMethods.EventType.Exception.ToString()

            logs.Add(conversionLog)

        End Try

        ' The flush also runs after an exception, so the error entry is written in the same batch.
        ' Clearing the list stops the next caller from writing these entries a second time.
        If logs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Builds up to three witness records from the current reader row: two witnesses of type None
    ''' and one officiant that also has a title. Validate may return Nothing, and only non-Nothing
    ''' results are stored, all in one call. This method never stores or clears logs, so its
    ''' entries, including the exception entry, stay in the shared list until another method flushes
    ''' it. The conDest and iDocID parameters are used only in the exception log.
    ''' </summary>
    Public Sub processWitnessData(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, ByVal iDocID As Integer, ByVal docNumToLog As String, ByVal logTemplate As ConversionLog, ByVal logs As List(Of ConversionLog), licenseId As Integer?)
        Try

            Dim marriageWitnesses As New List(Of MarriageWitness)

            ' process Witness 1
            Dim witnessOneValidator As New MarriageWitnessesValidator()
            witnessOneValidator.setLicenseID(licenseId)
            witnessOneValidator.setWitnessType(MarriageWitnessesValidator.Type.None)
            ' Every field read here goes through GlobalMethods.GetDataField on the same reader, so
            ' all three people come from one source row.
            witnessOneValidator.setFullName(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            witnessOneValidator.setStreet(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            witnessOneValidator.setCity(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            witnessOneValidator.setState(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            witnessOneValidator.setZip(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)

            Dim witnessOne As New MarriageWitness
            witnessOne = witnessOneValidator.Validate()
            ' A witness that fails validation is dropped without an extra log entry here; whatever
            ' the validator wrote into logs is all that is recorded.
            If Not IsNothing(witnessOne) Then
                marriageWitnesses.Add(witnessOne)
            End If

            ' process Witness 2
            Dim witnessTwoValidator As New MarriageWitnessesValidator()
            witnessTwoValidator.setLicenseID(licenseId)
            witnessTwoValidator.setWitnessType(MarriageWitnessesValidator.Type.None)
            witnessTwoValidator.setFullName(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            witnessTwoValidator.setStreet(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            witnessTwoValidator.setCity(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            witnessTwoValidator.setState(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            witnessTwoValidator.setZip(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)

            Dim witnessTwo As New MarriageWitness
            witnessTwo = witnessTwoValidator.Validate()
            If Not IsNothing(witnessTwo) Then
                marriageWitnesses.Add(witnessTwo)
            End If

            ' process Officiant
            Dim OfficiantValidator As New MarriageWitnessesValidator()
            OfficiantValidator.setLicenseID(licenseId)
            ' The officiant is told apart from the two witnesses only by this type and by the
            ' setTitle call below.
            OfficiantValidator.setWitnessType(MarriageWitnessesValidator.Type.Officient)
            OfficiantValidator.setFullName(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            OfficiantValidator.setStreet(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            OfficiantValidator.setCity(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            OfficiantValidator.setState(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            OfficiantValidator.setZip(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)
            OfficiantValidator.setTitle(GlobalMethods.GetDataField(dr, ""), True, logs, logTemplate)

            Dim Officiant As New MarriageWitness
            Officiant = OfficiantValidator.Validate()
            If Not IsNothing(Officiant) Then
                marriageWitnesses.Add(Officiant)
            End If

            ' The store runs only when at least one of the three people validated. If all three
            ' return Nothing, nothing is written.
            If marriageWitnesses.Any Then
                DataController.MarriageWitness.StoreMarriageWitnesses(marriageWitnesses)
            End If

        Catch ex As Exception

            ' add any exception data to the logs
            Dim conversionLog As New ConversionLog
            conversionLog.DocID = iDocID
            conversionLog.DocNumber = docNumToLog
            conversionLog.OriginalValue = String.Empty
            conversionLog.NewValue = String.Empty
            conversionLog.Exception = ex.Message
            conversionLog.InnerException = String.Empty
            conversionLog.Comment = "Exception occurred writing marriage witness data"
            conversionLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString()
            conversionLog.Type = GlobalMethods.EventType.Exception.ToString()

            logs.Add(conversionLog)

        End Try

    End Sub

    ''' <summary>
    ''' Loads every party row for one license from the source and converts each row with its
    ''' parents. The reader passed in is used only to read the license number; after that the
    ''' variable points at readers opened here. The same query runs twice: first every row is
    ''' processed as a Bride, then every row again as a Groom. An exception in either pass skips the
    ''' rest of both passes and is logged with iDocID and docNumToLog, and the logs are flushed at
    ''' the end in every case.
    ''' </summary>
    Public Sub ProcessMarriagePartiesFromDBTable(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, ByVal iDocID As Integer, ByVal docNumToLog As String, ByVal logs As List(Of ConversionLog), licenseId As Integer?)
        Try
            Dim licenseNumber As String
            Dim cmd As New OdbcCommand
            Dim readCount As Integer
            Dim selectCount As Integer
            Dim adapter As New OdbcDataAdapter
            Dim myTable As New DataTable

            ' Acts only as the template for the cleanText call, so cleaning messages are tagged
            ' with the Marriage section.
            Dim conversionLog As New ConversionLog
            conversionLog.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString

            'SELECT * From parties
            licenseNumber = CStr(GlobalMethods.getDataFieldAsInteger(dr, marriageLicenseNumberField))
            licenseNumber = Cleaner.cleanText(licenseNumber, logs, conversionLog)
            ' ODBC binds "?" placeholders by position, so the parameter name given to AddWithValue
            ' serves only as a label.
            cmd.CommandText = "SELECT *" & " FROM " & " WHERE LicenseNumber = ?"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("LicenseNumber", licenseNumber)
            adapter.SelectCommand = cmd

            ' The DataTable fill exists only to get a row total for the debug progress line. The
            ' rows that are actually processed come from the separate ExecuteReader call below,
            ' which runs the query again.
            adapter.Fill(myTable)
            selectCount = myTable.Rows.Count
            readCount = 0
            dr = cmd.ExecuteReader()
            Dim howManyMarriages As Integer

            Do While (dr.Read())
                readCount = readCount + 1
                Debug.WriteLine(" read count " & readCount & " of " & selectCount)
                ' The returned ID is passed on as the parents' party ID. When storing the party
                ' fails it is 0, and no parents are stored.
                howManyMarriages = ProcessMarriageParties(dr, conDest, readCount, selectCount, logs, licenseId, MarriagePartiesValidator.Type.Bride)
                ' Parents are written only when ProcessMarriageParties returns a positive ID.
                ' After an exception it returns 0, so that party's parents are skipped and the
                ' loop moves on to the next row.
                If howManyMarriages > 0 Then ProcessMarriagePartiesParents(dr, conDest, readCount, selectCount, logs, howManyMarriages)

            Loop
            ' The first reader must be closed before the command runs again, because the ODBC
            ' connection allows one open reader at a time.
            dr.Close()

            'SELECT * From parties
            cmd.CommandText = "SELECT *" & " FROM " & " WHERE LicenseNumber = ?"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("LicenseNumber", licenseNumber)
            adapter.SelectCommand = cmd

            adapter.Fill(myTable)
            selectCount = myTable.Rows.Count
            readCount = 0
            dr = cmd.ExecuteReader()
            Dim howManyGrooms As Integer

            Do While (dr.Read())
                readCount = readCount + 1
                Debug.WriteLine(" read count " & readCount & " of " & selectCount)
                howManyGrooms = ProcessMarriageParties(dr, conDest, readCount, selectCount, logs, licenseId, MarriagePartiesValidator.Type.Groom)
                If howManyGrooms > 0 Then ProcessMarriagePartiesParents(dr, conDest, readCount, selectCount, logs, howManyGrooms)
            Loop

            dr.Close()
            ' The command is disposed only on the success path. When an exception is thrown,
            ' control jumps to the Catch block before this line runs.
            cmd.Dispose()
        Catch ex As Exception

            ' add any exception data to the logs
            Dim conversionLog As New ConversionLog
            conversionLog.DocID = iDocID
            conversionLog.DocNumber = docNumToLog
            conversionLog.OriginalValue = String.Empty
            conversionLog.NewValue = String.Empty
            conversionLog.Exception = ex.Message
            conversionLog.InnerException = String.Empty
            conversionLog.Comment = "Exception occurred writing marraige party record"
            conversionLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString()
            conversionLog.Type = GlobalMethods.EventType.Exception.ToString()

            logs.Add(conversionLog)

        End Try

        If logs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Converts the current reader row into one MarriageParty of the given type, stores it, and
    ''' returns the destination record ID that GlobalMethods.GetNewRecordID reads back for
    ''' "MarrageParties". On success it returns before the log flush at the bottom, so any cleaning
    ''' or validation entries stay in logs for the caller. On an exception it logs with DocID 0 and
    ''' an empty DocNumber, flushes the logs, and returns 0. The count and total parameters are not
    ''' used.
    ''' </summary>
    Public Function ProcessMarriageParties(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, count As Integer, total As Integer, ByVal logs As List(Of ConversionLog), licenseId As Integer?, type As MarriagePartiesValidator.Type) As Integer
        Dim validator As New MarriagePartiesValidator()

        Dim DocID As Integer = 0
        Dim DocNumber As String = String.Empty

        ' This single template is passed to every setter, so all field-level messages from this
        ' row share the Marriage section and have no document identifiers.
        Dim conversionLog As New ConversionLog
        conversionLog.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString

        Try

            validator.setLicenseID(licenseId)
            validator.setType(type)
            validator.setFirstName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setMiddleName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setLastName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setSuffix(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setAltFirstName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setAltMiddleName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setAltLastName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setSSN(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setBirthName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setMaidenName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            
            validator.setPOB(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setBirthplace(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)

            validator.setStreet(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setCity(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            ' Unlike its neighbours, this state setter also receives the destination connection.
            validator.setState(GlobalMethods.GetDataField(dr, ""), conDest, True, logs, conversionLog)
            validator.setZip(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setResidenceCounty(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)

            validator.setPrevMarriageLocation(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setApproximateEndDate(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setFelonyLocation(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setCourtType(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setProofDescription(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)

            validator.setBirthCounty(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setBirthCity(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setTelephoneNumber(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setEmailAddress(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setPreviousPartner(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)

            ' These setters take only the raw value. They get no logs list or template, so they
            ' cannot add entries to the shared list through this call.
            validator.setProofTypeID(GlobalMethods.GetDataField(dr, ""))
            validator.setRaceID(GlobalMethods.GetDataField(dr, ""))
            validator.setEndReasonID(GlobalMethods.GetDataField(dr, ""))


            validator.setMarriageCount(GlobalMethods.GetDataField(dr, ""))
            validator.setCollege(GlobalMethods.GetDataField(dr, ""))
            validator.setEducation(GlobalMethods.GetDataField(dr, ""))
            validator.setGender(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setProofAge(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            validator.setClassification(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)


            validator.setDOB(GlobalMethods.GetDataField(dr, ""))
            validator.setDateEnded(GlobalMethods.GetDataField(dr, ""))



            ' Each yes/no column is cleaned and then compared exactly against "Y", "Yes", "T" and
            ' "True". Any other value, such as "N", "1" or an empty value, becomes False rather
            ' than being logged as invalid.
            Dim felony As String = Cleaner.cleanText(GlobalMethods.GetDataField(dr, ""), logs, conversionLog)
            Dim FelonyValue As Boolean = (felony = "Y") Or (felony = "Yes") Or (felony = "T") Or (felony = "True")
            validator.setHasFelonyConviction(FelonyValue)

            Dim isFirstMarriage As String = Cleaner.cleanText(GlobalMethods.GetDataField(dr, ""), logs, conversionLog)
            Dim isFirstMarriageValue As Boolean = (isFirstMarriage = "Y") Or (isFirstMarriage = "Yes") Or (isFirstMarriage = "T") Or (isFirstMarriage = "True")
            ' This flag and the ones below get the logs list and template, but the felony flag
            ' above does not.
            validator.setIsFirstMarriage(isFirstMarriageValue, True, logs, conversionLog)

            Dim haveNeverBeenMarried As String = Cleaner.cleanText(GlobalMethods.GetDataField(dr, ""), logs, conversionLog)
            Dim haveNeverBeenMarriedValue As Boolean = (haveNeverBeenMarried = "Y") Or (haveNeverBeenMarried = "Yes") Or (haveNeverBeenMarried = "T") Or (haveNeverBeenMarried = "True")
            validator.setOtherNotMarried(haveNeverBeenMarriedValue, True, logs, conversionLog)

            Dim WasMarriageVoluntary As String = Cleaner.cleanText(GlobalMethods.GetDataField(dr, ""), logs, conversionLog)
            Dim WasMarriageVoluntaryValue As Boolean = (WasMarriageVoluntary = "Y") Or (WasMarriageVoluntary = "Yes") Or (WasMarriageVoluntary = "T") Or (WasMarriageVoluntary = "True")
            validator.setVoluntaryContribution(WasMarriageVoluntaryValue, True, logs, conversionLog)

            Dim EitherMarried As String = Cleaner.cleanText(GlobalMethods.GetDataField(dr, ""), logs, conversionLog)
            Dim EitherMarriedValue As Boolean = (EitherMarried = "Y") Or (EitherMarried = "Yes") Or (EitherMarried = "T") Or (EitherMarried = "True")
            validator.setEitherMarried(EitherMarriedValue, True, logs, conversionLog)

            Dim relatedToApplicant As String = Cleaner.cleanText(GlobalMethods.GetDataField(dr, ""), logs, conversionLog)
            Dim relatedToApplicantValue As Boolean = (relatedToApplicant = "Y") Or (relatedToApplicant = "Yes") Or (relatedToApplicant = "T") Or (relatedToApplicant = "True")
            validator.setRelatedToApplicant(relatedToApplicantValue, True, logs, conversionLog)

            Dim DelinquentSupport As String = Cleaner.cleanText(GlobalMethods.GetDataField(dr, ""), logs, conversionLog)
            Dim DelinquentSupportValue As Boolean = (DelinquentSupport = "Y") Or (DelinquentSupport = "Yes") Or (DelinquentSupport = "T") Or (DelinquentSupport = "True")
            validator.setDelinquentSupport(DelinquentSupportValue, True, logs, conversionLog)

            ' The same four-word test is used for every flag, so a new flag column needs the same
            ' comparison to read its text the same way.
            Dim DivorcedLast30Days As String = Cleaner.cleanText(GlobalMethods.GetDataField(dr, ""), logs, conversionLog)
            Dim DivorcedLast30DaysValue As Boolean = (DivorcedLast30Days = "Y") Or (DivorcedLast30Days = "Yes") Or (DivorcedLast30Days = "T") Or (DivorcedLast30Days = "True")
            validator.setDivorcedLast30(DivorcedLast30DaysValue, True, logs, conversionLog)

            Dim marriageParty As New MarriageParty

            ' The result of Validate is stored without a Nothing check, in a one-item list, so
            ' each party is written by its own call.
            marriageParty = validator.Validate()

            DataController.MarriageParty.StoreMarriageParties(New List(Of MarriageParty) From {marriageParty})

            ' The ID is read from the destination right after the store.
            ' ProcessMarriagePartiesFromDBTable then passes it to the parents as their party ID,
            ' so reading it here, straight after the store, is what keeps parents attached to this
            ' party.
            Dim marriagePartyID = GlobalMethods.GetNewRecordID(conDest, "MarrageParties")
            Return marriagePartyID

        Catch ex As Exception
            ' add any exception data to the logs
            Dim conversionLog2 As New ConversionLog
            conversionLog2.DocID = DocID
            conversionLog2.DocNumber = DocNumber
            conversionLog2.OriginalValue = String.Empty
            conversionLog2.NewValue = String.Empty
            conversionLog2.Exception = ex.Message
            conversionLog2.InnerException = String.Empty
            conversionLog2.Comment = "Exception occurred writing party record"
            conversionLog2.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString()
            conversionLog2.Type = GlobalMethods.EventType.Exception.ToString()

            logs.Add(conversionLog2)

        End Try

        If logs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
        ' This line is reached only after an exception, because the success path has already
        ' returned the new ID.
        Return 0
    End Function


    ''' <summary>
    ''' Builds a mother and a father record from the current reader row, both tied to partyID, and
    ''' stores them together in one call. If any setter, Validate or the store throws, neither
    ''' parent is written. The failure is logged with DocID 0 and an empty DocNumber, and the logs
    ''' are flushed in every case. The count and total parameters are not used.
    ''' </summary>
    Public Sub ProcessMarriagePartiesParents(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, count As Integer, total As Integer, ByVal logs As List(Of ConversionLog), partyID As Integer)
        Dim DocID As Integer = 0

        Dim DocNumber As String = String.Empty

        Dim conversionLog As New ConversionLog
        conversionLog.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString

        Dim marriagePartyParents As List(Of MarriagePartyParent) = New List(Of MarriagePartyParent)


        Try

            'setup mother
            Dim motherValidator As New MarriagePartyParentsValidator()
            motherValidator.setPartyID(partyID)
            motherValidator.setType(MarriagePartyParentsValidator.Type.Mother)
            ' Each parent gets a full name and separate name parts from their own fields; this
            ' code does not split the full name the way the groom routine does.
            motherValidator.setFullName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            motherValidator.setFirstName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            motherValidator.setMiddleName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            motherValidator.setLastName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            motherValidator.setMaidenName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            ' setPOB takes the destination connection where the other setters take the Boolean
            ' flag.
            motherValidator.setPOB(GlobalMethods.GetDataField(dr, ""), conDest, logs, conversionLog)
            motherValidator.setLocation(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)

            motherValidator.setAddress(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            motherValidator.setCity(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            motherValidator.setState(GlobalMethods.GetDataField(dr, ""), conDest, True, logs, conversionLog)
            motherValidator.setZip(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)

            Dim motherParty As New MarriagePartyParent
            motherParty = motherValidator.Validate()
            ' The mother is added as Validate returned it, with no Nothing check, unlike the
            ' witness records.
            marriagePartyParents.Add(motherParty) ' put the mother in the list

            'setup father 
            Dim fatherValidator As New MarriagePartyParentsValidator()
            ' The father gets the same partyID as the mother, so both rows hang off the one party
            ' record returned by ProcessMarriageParties.
            fatherValidator.setPartyID(partyID)
            fatherValidator.setType(MarriagePartyParentsValidator.Type.Father)
            fatherValidator.setFullName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            fatherValidator.setFirstName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            fatherValidator.setMiddleName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            fatherValidator.setLastName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            fatherValidator.setMaidenName(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            fatherValidator.setPOB(GlobalMethods.GetDataField(dr, ""), conDest, logs, conversionLog)
            fatherValidator.setLocation(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)

            fatherValidator.setAddress(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            fatherValidator.setCity(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)
            fatherValidator.setState(GlobalMethods.GetDataField(dr, ""), conDest, True, logs, conversionLog)
            fatherValidator.setZip(GlobalMethods.GetDataField(dr, ""), True, logs, conversionLog)

            Dim fatherParty As New MarriagePartyParent
            fatherParty = fatherValidator.Validate()
            marriagePartyParents.Add(fatherParty) ' put the father in the list

            ' Both parents go to the store in one call, after both validators have finished.
            ConversionStorage.DataController.MarriagePartyParent.StoreMarriagePartyParents(marriagePartyParents)

        Catch ex As Exception
            ' add any exception data to the logs
            Dim conversionLog2 As New ConversionLog
            conversionLog2.DocID = DocID
            conversionLog2.DocNumber = DocNumber
            conversionLog2.OriginalValue = String.Empty
            conversionLog2.NewValue = String.Empty
            conversionLog2.Exception = ex.Message
            conversionLog2.InnerException = String.Empty
            conversionLog2.Comment = "Exception occurred writing party parent record"
            conversionLog2.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString()
            conversionLog2.Type = GlobalMethods.EventType.Exception.ToString()

            logs.Add(conversionLog2)

        End Try
        ' Flushing here writes every entry gathered for this row, including any that
        ' ProcessMarriageParties left in the list on success.
        If logs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub

End Module
