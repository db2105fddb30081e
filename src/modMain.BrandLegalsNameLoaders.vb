' Reads source tables over ODBC and either writes brand legal text into destination custom field
' values or builds in-memory dictionaries keyed by each row's document image link. Every routine
' uses the same pattern. It fills a DataTable once only to count rows for a Status progress
' object, then runs the same command again as a reader and streams the rows while watching the
' cancel checkbox on frmMain. The marriage, birth, death, military and commission name loaders
' assume rows for one image link arrive next to each other. They collect values for the current
' link, store them when the link changes, and store the last group after the loop. The two notes
' loaders group by link in any row order.
Imports System.Data.Odbc
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports ConversionReview
Imports System.Data.SqlClient

Partial Module modMain

    ''' <summary>
    ''' Dictionary key for the branch entry in the military name dictionaries; the matching name
    ''' entry uses the literal key "Name".
    ''' </summary>
    Private Const militaryBranchName As String = "Branch"

    ''' <summary>
    ''' Streams every row of the brands source table into ProcessBrandLegalRecords, one row at a
    ''' time, until the rows run out or the user cancels.
    ''' </summary>
    Sub ConvertBrandLegals(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        'Create odbc command and Data Reader to pull data from the source DB
        Dim odbcCmd As New OdbcCommand()
        odbcCmd.Connection = conSrc
        Dim odbcAdaptor As OdbcDataAdapter = New OdbcDataAdapter()
        Dim sqlCmd As New SqlCommand()
        sqlCmd.Connection = conDest
        Dim sDataTable As New DataTable
        Dim logs As New List(Of ConversionLog)
        odbcCmd.CommandText = "SELECT * FROM [Brands_PRPG.TXT]"
        odbcAdaptor.SelectCommand = odbcCmd
        ' The filled table only supplies the row count for progress; the rows are read a second
        ' time through ExecuteReader below, so the source table is queried twice.
        odbcAdaptor.Fill(sDataTable)
        Dim iTotalCount = sDataTable.Rows.Count
        Dim sStatus As Status = New Status(iTotalCount)
        Dim odbcReader As OdbcDataReader = odbcCmd.ExecuteReader()

        While odbcReader.Read()
            ' Cancel is checked before the count is incremented, so the progress count covers only
            ' rows that were handed on for processing.
            If frmMain.CheckBoxCancel.Checked Then
                sStatus.UpdateMessage("Cancelled", True)
                Exit While
            End If
            sStatus.incrementCount()
            ' Each row is handled on its own, and ProcessBrandLegalRecords catches its own
            ' exceptions, so one failing row does not stop the loop.
            ProcessBrandLegalRecords(odbcReader, conDest, sStatus)
        End While
        odbcReader.Close()
        odbcCmd.Dispose()
        sqlCmd.Dispose()
    End Sub

    ''' <summary>
    ''' Stores one brand legal row as a custom field value on its destination document, in the
    ''' BRANDS group under either LOCATION or DESCRIPTION.
    ''' </summary>
    Public Sub ProcessBrandLegalRecords(ByVal odbcDataReader As OdbcDataReader, ByVal conDest As SqlConnection, ByVal status As Status)

        Dim validator As LegalsValidator = New LegalsValidator()

        Dim nDocID As Integer = 0
        Dim sDocNumber As String = String.Empty
        'create a new log for this document
        Dim logs As New List(Of ConversionLog)
        Dim logTemplate As ConversionLog = New ConversionLog With {.ConversionSection = ConversionSections.Legals.ToString()}

        Dim logWriter As New ConversionLogWriter(ConversionSections.Documents)

        Try
            '---Pull the doc number fields.
            Dim docLegalText = GetDataField(odbcDataReader, legalNotesField)

            ' Rows with no legal text are skipped without any log or status update.
            If Not String.IsNullOrEmpty(docLegalText) Then

                'look up doc id, if not foud skip record.
                Dim sImageLink = GetDataField(odbcDataReader, docImageLinkField)
                ' The document is found by its image link; a result of zero or less means no
                ' match, and the row is skipped silently.
                nDocID = GetKeyId(conDest, sImageLink)
                If nDocID > 0 Then

                    ' The document number is used only for logging and status text, so an empty
                    ' number does not stop the store.
                    sDocNumber = GetDocNumber(conDest, nDocID)
                    If Not String.IsNullOrEmpty(sDocNumber) Then
                        logTemplate.DocNumber = sDocNumber  ' docNumber
                    End If

                    validator.setDocID(nDocID)

                    ' The group and field ids are looked up again for every row rather than
                    ' cached.
                    Dim customFieldGroupID As Integer = GetCustomeFieldGroupID(conDest, "BRANDS")
                    ' The text is upper-cased and matched as a substring. For example, "left
                    ' shoulder" or "RIGHT HIP" goes to LOCATION, while "BAR C" goes to
                    ' DESCRIPTION. Any word that contains LEFT or RIGHT also counts.
                    Dim customFieldID As Integer = 0
                    'If the text contains left or right send to LOCATION, otherwise send to DESCRIPTION...
                    If (docLegalText.ToUpper().Contains("LEFT") Or docLegalText.ToUpper().Contains("RIGHT")) Then
                        'Set Customfield
                        customFieldID = GetCustomFieldID(conDest, customFieldGroupID, "LOCATION")

                        Dim fieldValue As New ConversionStorage.Domain.CustomFieldValue With {.FieldID = customFieldID, .DocID = nDocID, .FieldValue = docLegalText}
                        ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(fieldValue)
                    Else
                        customFieldID = GetCustomFieldID(conDest, customFieldGroupID, "DESCRIPTION")

                        Dim fieldValue As New ConversionStorage.Domain.CustomFieldValue With {.FieldID = customFieldID, .DocID = nDocID, .FieldValue = docLegalText}
                        ConversionStorage.DataController.CustomFieldValue.StoreCustomFieldValue(fieldValue)
                    End If

                    ' Status text changes only for rows that reached the store step.
                    status.UpdateStatus("Converting locations for doc " & sDocNumber, False)

                End If

            End If

        Catch ex As Exception
            ' nDocID and sDocNumber show how far the row got before the failure: 0 and empty if it
            ' failed before the document lookup.
            ConversionLogWriter.LogException(nDocID, sDocNumber, ConversionSections.Legals, "Exception occurred while writing brand legal data", ex, EventType.Exception)
        End Try

        If logs.Any() Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Builds a map from image link to that row's six return-address fields, each keyed by its own
    ''' field-name constant, for the caller to use later during conversion.
    ''' </summary>
    Public Function loadAddressData(ByVal conSrc As OdbcConnection, ByVal mailbackTableName As String, ByVal dataType As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim addressData As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

        Dim odbcCmd As New OdbcCommand()
        odbcCmd.Connection = conSrc
        Dim odbcAdaptor As OdbcDataAdapter = New OdbcDataAdapter()
        Dim sDataTable As New DataTable
        odbcCmd.CommandText = "SELECT * FROM " & mailbackTableName
        odbcAdaptor.SelectCommand = odbcCmd
        odbcAdaptor.Fill(sDataTable)
        Dim iTotalCount = sDataTable.Rows.Count
        Dim sStatus As Status = New Status(iTotalCount)
        Dim odbcReader As OdbcDataReader = odbcCmd.ExecuteReader()

        Dim returnToAdd As String
        Dim returnAdd1 As String
        Dim returnAdd2 As String
        Dim returnCity As String
        Dim returnState As String
        Dim returnZip As String
        Dim mailbackInfo As Dictionary(Of String, String)
        Dim imgLink As String

        While odbcReader.Read()
            If frmMain.CheckBoxCancel.Checked Then
                sStatus.UpdateMessage("Cancelled", True)
                Exit While
            End If
            sStatus.incrementCount()
            returnToAdd = GetDataField(odbcReader, returnToField)
            returnAdd1 = GetDataField(odbcReader, returnAdd1Field)
            returnAdd2 = GetDataField(odbcReader, returnAdd2Field)
            returnCity = GetDataField(odbcReader, returnCityField)
            returnState = GetDataField(odbcReader, returnStateField)
            returnZip = GetDataField(odbcReader, returnZipField)

            ' A fresh inner dictionary is made for every row, so no two links share one address
            ' object.
            mailbackInfo = New Dictionary(Of String, String)
            mailbackInfo.Add(returnToField, returnToAdd)
            mailbackInfo.Add(returnAdd1Field, returnAdd1)
            mailbackInfo.Add(returnAdd2Field, returnAdd2)
            mailbackInfo.Add(returnCityField, returnCity)
            mailbackInfo.Add(returnStateField, returnState)
            mailbackInfo.Add(returnZipField, returnZip)

            imgLink = GetDataField(odbcReader, docImageLinkField)
            ' Dictionary.Add throws on a repeated key. Each image link must therefore appear only
            ' once in the table, or the load stops with an exception before the reader is closed.
            addressData.Add(imgLink, mailbackInfo)

            sStatus.UpdateStatus("Loading " & dataType, False)
        End While

        odbcReader.Close()
        odbcCmd.Dispose()
        Return addressData
    End Function

    ''' <summary>
    ''' Collects every note for each image link into a list, keeping the order the rows were read,
    ''' whether or not rows for a link are adjacent.
    ''' </summary>
    Public Function loadNotesData(ByVal conSrc As OdbcConnection, ByVal notesTableName As String, ByVal dataType As String) As Dictionary(Of String, List(Of String))
        Dim notesData As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

        Dim noteList As List(Of String) = New List(Of String)

        Dim odbcCmd As New OdbcCommand()
        odbcCmd.Connection = conSrc

        Dim odbcAdaptor As OdbcDataAdapter = New OdbcDataAdapter()
        Dim sDataTable As New DataTable
        odbcCmd.CommandText = "SELECT * FROM " & notesTableName
        odbcAdaptor.SelectCommand = odbcCmd
        odbcAdaptor.Fill(sDataTable)
        Dim iTotalCount = sDataTable.Rows.Count
        Dim sStatus As Status = New Status(iTotalCount)
        Dim odbcReader As OdbcDataReader = odbcCmd.ExecuteReader()

        Dim note As String
        Dim imgLink As String

        ' VB's And evaluates both sides, so Read runs before the cancel test. A cancel ends the
        ' loop quietly, without a "Cancelled" message, and keeps the notes already grouped.
        While odbcReader.Read() And Not frmMain.CheckBoxCancel.Checked

            sStatus.incrementCount()
            sStatus.UpdateStatus("Loading " & dataType, False)

            note = GetDataField(odbcReader, docNotesField)
            imgLink = GetDataField(odbcReader, docImageLinkField)

            ' The existing list is taken out and the same list object is put back after the new
            ' note is added. For example, rows (A,n1), (B,n2), (A,n3) give A → [n1, n3] and B →
            ' [n2].
            If notesData.ContainsKey(imgLink) Then
                noteList = notesData(imgLink)
                notesData.Remove(imgLink)
            Else
                noteList = New List(Of String)
            End If

            noteList.Add(note)

            notesData.Add(imgLink, noteList)


        End While

        odbcReader.Close()
        odbcCmd.Dispose()
        Return notesData
    End Function

    ''' <summary>
    ''' Builds, for each image link, a dictionary with a groom entry, a bride entry and an optional
    ''' other-names entry. It reads party rows that must be grouped by link in consecutive order.
    ''' </summary>
    Public Function loadMarriageNamesData(ByVal conSrc As OdbcConnection, ByVal logs As List(Of ConversionLog), ByVal nameTable As String, ByVal dataType As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim namesData As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        Dim odbcCmd As New OdbcCommand()
        odbcCmd.Connection = conSrc

        Dim odbcAdaptor As OdbcDataAdapter = New OdbcDataAdapter()
        Dim sDataTable As New DataTable
        odbcCmd.CommandText = "SELECT * FROM " & nameTable
        odbcAdaptor.SelectCommand = odbcCmd
        odbcAdaptor.Fill(sDataTable)
        Dim iTotalCount = sDataTable.Rows.Count
        Dim sStatus As Status = New Status(iTotalCount)
        Dim odbcReader As OdbcDataReader = odbcCmd.ExecuteReader()

        Dim imgLast As String = ""
        Dim imgLink As String = ""
        Dim groomNames = ""
        Dim brideNames = ""
        Dim namesList = ""
        Dim partyName As String
        Dim partyType As String

        Dim nameDict As Dictionary(Of String, String)

        While odbcReader.Read()
            If frmMain.CheckBoxCancel.Checked Then
                sStatus.UpdateMessage("Cancelled", True)
                Exit While
            End If
            sStatus.incrementCount()

            partyType = GetDataField(odbcReader, sPartyTypeField)
            partyName = GetDataField(odbcReader, sPartyNameField)
            imgLink = GetDataField(odbcReader, docImageLinkField)

            ' A change of link stores the group collected for the previous link. The empty-imgLast
            ' test skips this on the first row, when nothing has been collected yet.
            If Not imgLink.Equals(imgLast) And Not (imgLast.Equals("")) Then
                nameDict = New Dictionary(Of String, String)
                nameDict.Add(groomNameType, groomNames)
                nameDict.Add(brideNameType, brideNames)
                If Not (namesList.Equals("")) Then
                    nameDict.Add(otherNameType, namesList)
                End If
                ' Groups stored here are kept even if the groom name is empty. A link that shows
                ' up again later, not next to its first rows, makes Add throw.
                namesData.Add(imgLast, nameDict)
                groomNames = ""
                brideNames = ""
                namesList = ""
            End If

            ' The first "D" row fills the groom and the first row of any other type fills the
            ' bride. Later rows of either kind go to the other-names entry. For example, D "SMITH
            ' JOHN", R "DOE JANE", D "SMITH J" gives Groom = SMITH JOHN, Bride = DOE JANE, Other =
            ' SMITH J.
            If partyType.Equals("D") Then
                If groomNames.Equals("") Then
                    groomNames = partyName
                Else
                    ' The other-names value is replaced, not appended, so only the last extra name
                    ' of a group is kept.
                    namesList = partyName
                End If
            Else
                If brideNames.Equals("") Then
                    brideNames = partyName
                Else
                    namesList = partyName
                End If
            End If

            imgLast = imgLink

            sStatus.UpdateStatus("Loading " & dataType, False)

        End While
        ' The last group is stored only when it has a groom name, unlike groups stored inside the
        ' loop. A final link with only non-"D" rows is therefore dropped.
        If Not groomNames.Equals("") Then
            nameDict = New Dictionary(Of String, String)
            nameDict.Add(groomNameType, groomNames)
            nameDict.Add(brideNameType, brideNames)
            If Not (namesList.Equals("")) Then
                nameDict.Add(otherNameType, namesList)
            End If
            namesData.Add(imgLast, nameDict)
        End If

        odbcReader.Close()
        odbcCmd.Dispose()
        Return namesData
    End Function

    ''' <summary>
    ''' Builds, for each consecutive run of rows with one image link, a dictionary holding child,
    ''' father and mother names. When a party type repeats, the extra name goes into the next free
    ''' slot and an error text records the repeat.
    ''' </summary>
    Public Function loadBirthNamesData(ByVal conSrc As OdbcConnection, ByVal logs As List(Of ConversionLog), ByVal nameTable As String, ByVal dataType As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim namesData As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

        Dim odbcCmd As New OdbcCommand()
        odbcCmd.Connection = conSrc

        Dim logTemplate As ConversionLog = New ConversionLog With {.DocNumber = "Unknown", .ConversionSection = ConversionSections.Birth.ToString()}

        Dim odbcAdaptor As OdbcDataAdapter = New OdbcDataAdapter()
        Dim sDataTable As New DataTable
        odbcCmd.CommandText = "SELECT * FROM " & nameTable
        odbcAdaptor.SelectCommand = odbcCmd
        odbcAdaptor.Fill(sDataTable)
        Dim iTotalCount = sDataTable.Rows.Count
        Dim sStatus As Status = New Status(iTotalCount)
        Dim odbcReader As OdbcDataReader = odbcCmd.ExecuteReader()
        Dim imgLast As String = ""
        Dim imgLink As String = ""
        Dim childNames = ""
        Dim fatherNames = ""
        Dim motherNames = ""
        Dim errorList = ""
        Dim partyName As String
        Dim partyType As String

        Dim birthNameDict As Dictionary(Of String, String)

        While odbcReader.Read() And Not frmMain.CheckBoxCancel.Checked

            sStatus.incrementCount()
            sStatus.UpdateStatus("Loading " & dataType, False)

            partyType = GetDataField(odbcReader, sPartyTypeField)
            partyName = GetDataField(odbcReader, sPartyNameField)
            imgLink = GetDataField(odbcReader, docImageLinkField)

            ' Stores the finished group for the previous link once the link changes; the
            ' empty-imgLast test skips the very first row.
            If (Not imgLink.Equals(imgLast) And Not (imgLast.Equals(""))) Then
                birthNameDict = New Dictionary(Of String, String)
                birthNameDict.Add(birthChildName, childNames)
                birthNameDict.Add(birthFatherName, fatherNames)
                birthNameDict.Add(birthMotherName, motherNames)
                If Not (errorList.Equals("")) Then birthNameDict.Add(errorMessageField, errorList)
                namesData.Add(imgLast, birthNameDict)
                childNames = ""
                fatherNames = ""
                motherNames = ""
                errorList = ""
            End If

            '---Correct way to set the names, put add any missing to errors.
            If (partyType.Equals("D")) Then
                ' "D" fills the child first. For example, D "A", D "B", I "C" gives child A and
                ' mother B with "Multiple Child Names". C then becomes the father, and the error
                ' becomes "Multiple Child Names Multiple Mother Names".
                If (childNames.Equals("")) Then
                    childNames = partyName
                Else
                    If (motherNames.Equals("")) Then
                        motherNames = partyName
                    End If
                    If (errorList.Equals("")) Then
                        errorList = "Multiple Child Names"
                    Else
                        errorList &= " Multiple Child Names"
                    End If
                End If
            ElseIf (partyType.Equals("I")) Then
                ' "I" fills the mother. A second "I" fills the father only if the father is still
                ' empty, and it always adds the error text.
                If (motherNames.Equals("")) Then
                    motherNames = partyName
                Else
                    If (fatherNames.Equals("")) Then
                        fatherNames = partyName
                    End If
                    If (errorList.Equals("")) Then
                        errorList = "Multiple Mother Names"
                    Else
                        errorList &= " Multiple Mother Names"
                    End If
                End If
            Else
                ' Any other party type fills the father. A second one goes to the mother if she is
                ' empty; otherwise it replaces the father, so the last such name wins.
                If (fatherNames.Equals("")) Then
                    fatherNames = partyName
                Else
                    If (motherNames.Equals("")) Then
                        motherNames = partyName
                    Else
                        fatherNames = partyName
                    End If
                    If (errorList.Equals("")) Then
                        errorList = "Multiple Father Names"
                    Else
                        errorList &= " Multiple Father Names"
                    End If
                End If
            End If

            'set current img as last so we know when it changes and can do the proper reset
            imgLast = imgLink

        End While

        ' The last group is stored only if a child name was found, unlike groups stored inside the
        ' loop.
        If Not childNames.Equals("") Then
            birthNameDict = New Dictionary(Of String, String)
            birthNameDict.Add(birthChildName, childNames)
            birthNameDict.Add(birthFatherName, fatherNames)
            birthNameDict.Add(birthMotherName, motherNames)
            If Not (errorList.Equals("")) Then birthNameDict.Add(errorMessageField, errorList)
            namesData.Add(imgLast, birthNameDict)
        End If

        odbcReader.Close()
        odbcCmd.Dispose()
        Return namesData
    End Function

    ''' <summary>
    ''' Builds, for each consecutive run of rows with one image link, a dictionary with the deceased
    ''' name, an AKA name and an optional error text.
    ''' </summary>
    Public Function loadDeathNamesData(ByVal conSrc As OdbcConnection, ByVal logs As List(Of ConversionLog), ByVal nameTable As String, ByVal dataType As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim namesData As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

        Dim odbcCmd As New OdbcCommand()
        odbcCmd.Connection = conSrc

        Dim logTemplate As ConversionLog = New ConversionLog With {.DocNumber = "Unknown", .ConversionSection = ConversionSections.Death.ToString()}

        Dim odbcAdaptor As OdbcDataAdapter = New OdbcDataAdapter()
        Dim sDataTable As New DataTable
        odbcCmd.CommandText = "SELECT * FROM " & nameTable
        odbcAdaptor.SelectCommand = odbcCmd
        odbcAdaptor.Fill(sDataTable)
        Dim iTotalCount = sDataTable.Rows.Count
        Dim sStatus As Status = New Status(iTotalCount)
        Dim odbcReader As OdbcDataReader = odbcCmd.ExecuteReader()
        Dim errMsg As String = ""
        Dim imgLast As String = ""
        Dim imgLink As String = ""
        Dim decNames = ""
        Dim decAkaNames = ""
        Dim partyName As String
        Dim partyType As String

        Dim decNameDict As Dictionary(Of String, String) = New Dictionary(Of String, String)

        While odbcReader.Read()
            If frmMain.CheckBoxCancel.Checked Then
                sStatus.UpdateMessage("Cancelled", True)
                Exit While
            End If
            sStatus.incrementCount()
            partyType = GetDataField(odbcReader, sPartyTypeField)
            partyName = GetDataField(odbcReader, sPartyNameField)
            imgLink = GetDataField(odbcReader, docImageLinkField)

            ' Stores the previous link's group when the link changes, then resets names and error
            ' text for the new link.
            If ((Not imgLink.Equals(imgLast)) And Not (imgLast.Equals(""))) Then
                decNameDict = New Dictionary(Of String, String)

                decNameDict.Add(deathDeceasedName, decNames)
                decNameDict.Add(deathDeceasedAkaName, decAkaNames)
                If Not (errMsg.Equals("")) Then decNameDict.Add(errorMessageField, errMsg)
                namesData.Add(imgLast, decNameDict)
                decNames = ""
                decAkaNames = ""
                errMsg = ""
            End If

            ' imgLast is updated before classifying the row. The group has already been stored
            ' above for this row, so the order causes no issue.
            imgLast = imgLink

            '---Correct way to set the names, put add any missing to errors.
            If (partyType.Equals("D")) Then
                ' Only the first "D" name is kept; later ones are dropped, and only the error text
                ' records them.
                If (decNames.Equals("")) Then
                    decNames = partyName
                ElseIf errMsg.Equals("") Then
                    errMsg = "Multiple deceased names"
                Else
                    errMsg &= " Multiple deceased names"
                End If
            ElseIf (partyType.Equals("I")) Then
                If (decAkaNames.Equals("")) Then
                    decAkaNames = partyName
                ElseIf errMsg.Equals("") Then
                    errMsg = "Multiple deceased AKA names"
                Else
                    errMsg &= " Multiple deceased AKA names"
                End If
                '---Other party types are not supported and give errors.
            Else
                ' Assignment rather than append, so this message replaces any earlier repeat
                ' messages for the group, and a later unknown type replaces this one.
                errMsg = "Different Party Type: (" & partyType & ") for name " & partyName
            End If

            sStatus.UpdateStatus("Loading " & dataType, False)

        End While
        ' The last group is stored with no condition. If no row was read, the key is the starting
        ' empty imgLast, and both name values are empty.
        decNameDict = New Dictionary(Of String, String)
        decNameDict.Add(deathDeceasedName, decNames)
        decNameDict.Add(deathDeceasedAkaName, decAkaNames)
        If Not (errMsg.Equals("")) Then decNameDict.Add(errorMessageField, errMsg)
        namesData.Add(imgLast, decNameDict)

        odbcReader.Close()
        odbcCmd.Dispose()
        Return namesData
    End Function

    ''' <summary>
    ''' Returns True when the upper-cased suffix contains JR, SR, II or IV anywhere. "jr." passes
    ''' and "ESQ" fails. "III" is already matched by the II test. A Nothing suffix throws at
    ''' ToUpper.
    ''' </summary>
    Public Function checkValidSuffix(ByVal suffix As String) As Boolean

        Dim validSuffix As Boolean = suffix.ToUpper().Contains("JR")
        If Not validSuffix Then validSuffix = suffix.ToUpper().Contains("SR")
        If Not validSuffix Then validSuffix = suffix.ToUpper().Contains("II")
        If Not validSuffix Then validSuffix = suffix.ToUpper().Contains("III")
        If Not validSuffix Then validSuffix = suffix.ToUpper().Contains("IV")

        Return validSuffix

    End Function

    ''' <summary>
    ''' Normalises a date string and parses it through ParseDateTime, which also receives the
    ''' caller's log list and template.
    ''' </summary>
    Function formatDeathBirthDate(ByVal strDate As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As Date

        Dim parsedDate As Date = New Date()

        Try

            ' Dashes become slashes, so "1-5-1990" is handled the same as "1/5/1990".
            If (strDate.Contains("-")) Then
                strDate = strDate.Replace("-", "/")
            End If

            If (strDate.Contains("/")) Then
                If strDate.Length < 10 Then
                    ' A one-digit first part is zero-padded: "1/5/1990" becomes "01/5/1990".
                    If strDate.Substring(1, 1) = "/" Then
                        strDate = "0" & strDate
                    End If
                End If
                If strDate.Length < 10 Then
                    ' A one-digit second part is then padded: "01/5/1990" becomes "01/05/1990",
                    ' and "12/5/1990" becomes "12/05/1990". Strings shorter than three characters
                    ' make Substring throw, and that exception is caught below.
                    If strDate.Substring(2, 1) = "/" Then
                        strDate = strDate.Substring(0, 3) & "0" & strDate.Substring(3)
                    End If
                End If
                parsedDate = ParseDateTime(strDate, STANDARD_DATE_FORMAT, deathBirthDate, True, Nothing, logs, logTemplate)
            Else
                ' Strings with no separator are parsed with a different format constant.
                parsedDate = ParseDateTime(strDate, STANDARD_DEATH_DATE_FORMAT, deathBirthDate, True, Nothing, logs, logTemplate)
            End If

        Catch ex As Exception

        End Try

        ' Any exception, including a Nothing input, is swallowed, and the default Date value (1
        ' January of year 1) is returned in place of a parsed date.
        Return parsedDate

    End Function

    ''' <summary>
    ''' Builds, for each consecutive run of rows with one image link, a dictionary holding a person
    ''' name and a military branch.
    ''' </summary>
    Public Function loadMilitaryNamesData(ByVal conSrc As OdbcConnection, ByVal logs As List(Of ConversionLog), ByVal nameTable As String, ByVal dataType As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim namesData As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

        Dim odbcCmd As New OdbcCommand()
        odbcCmd.Connection = conSrc

        Dim logTemplate As ConversionLog = New ConversionLog With {.DocNumber = "Unknown", .ConversionSection = ConversionSections.Birth.ToString()}

        Dim odbcAdaptor As OdbcDataAdapter = New OdbcDataAdapter()
        Dim sDataTable As New DataTable
        odbcCmd.CommandText = "SELECT * FROM " & nameTable
        odbcAdaptor.SelectCommand = odbcCmd
        odbcAdaptor.Fill(sDataTable)
        Dim iTotalCount = sDataTable.Rows.Count
        Dim sStatus As Status = New Status(iTotalCount)
        Dim odbcReader As OdbcDataReader = odbcCmd.ExecuteReader()
        Dim imgLast As String = ""
        Dim imgLink As String = ""
        Dim names = ""
        Dim branchNames = ""
        Dim errorList = ""
        Dim partyName As String
        Dim partyType As String

        Dim militaryNameDict As Dictionary(Of String, String)

        While odbcReader.Read() And Not frmMain.CheckBoxCancel.Checked

            sStatus.incrementCount()
            sStatus.UpdateStatus("Loading " & dataType, False)

            partyType = GetDataField(odbcReader, sPartyTypeField)
            partyName = GetDataField(odbcReader, sPartyNameField)
            imgLink = GetDataField(odbcReader, docImageLinkField)

            If (Not imgLink.Equals(imgLast) And Not (imgLast.Equals(""))) Then
                militaryNameDict = New Dictionary(Of String, String)
                militaryNameDict.Add("Name", names)
                militaryNameDict.Add(militaryBranchName, branchNames)
                If Not (errorList.Equals("")) Then militaryNameDict.Add(errorMessageField, errorList)
                namesData.Add(imgLast, militaryNameDict)
                names = ""
                branchNames = ""
                errorList = ""
            End If
            '---if the name contains ARMY it should be in the military field otherwise stick it parties.
            If (partyName.Contains("ARMY")) Then
                ' The "ARMY" test is case-sensitive and matches a substring. Only the first such
                ' name in a group is kept as the branch.
                If (branchNames.Equals("")) Then
                    branchNames = partyName
                End If
            Else
                ' Each non-ARMY name replaces the one before it, so the last name in the group
                ' wins.
                names = partyName
            End If


            'set current img as last so we know when it changes and can do the proper reset
            imgLast = imgLink

        End While
        ' The last group is stored only if it has a non-branch name.
        If Not names.Equals("") Then
            militaryNameDict = New Dictionary(Of String, String)
            militaryNameDict.Add("Name", names)
            militaryNameDict.Add(militaryBranchName, branchNames)
            If Not (errorList.Equals("")) Then militaryNameDict.Add(errorMessageField, errorList)
            namesData.Add(imgLast, militaryNameDict)
        End If

        odbcReader.Close()
        odbcCmd.Dispose()
        Return namesData
    End Function

    ''' <summary>
    ''' Collects all party names for each consecutive run of rows with one image link into a list,
    ''' keeping the order the rows were read.
    ''' </summary>
    Public Function loadCommisionMinutesNamesData(ByVal conSrc As OdbcConnection, ByVal logs As List(Of ConversionLog), ByVal nameTable As String, ByVal dataType As String) As Dictionary(Of String, List(Of String))
        Dim namesData As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

        Dim odbcCmd As New OdbcCommand()
        odbcCmd.Connection = conSrc

        Dim logTemplate As ConversionLog = New ConversionLog With {.DocNumber = "Unknown", .ConversionSection = ConversionSections.Birth.ToString()}

        Dim odbcAdaptor As OdbcDataAdapter = New OdbcDataAdapter()
        Dim sDataTable As New DataTable
        odbcCmd.CommandText = "SELECT * FROM " & nameTable
        odbcAdaptor.SelectCommand = odbcCmd
        odbcAdaptor.Fill(sDataTable)
        Dim iTotalCount = sDataTable.Rows.Count
        Dim sStatus As Status = New Status(iTotalCount)
        Dim odbcReader As OdbcDataReader = odbcCmd.ExecuteReader()
        Dim imgLast As String = ""
        Dim imgLink As String = ""
        Dim errorList = ""
        Dim partyName As String

        Dim nameList As New List(Of String)

        While odbcReader.Read() And Not frmMain.CheckBoxCancel.Checked

            sStatus.incrementCount()
            sStatus.UpdateStatus("Loading " & dataType, False)

            partyName = GetDataField(odbcReader, sPartyNameField)
            imgLink = GetDataField(odbcReader, docImageLinkField)

            ' A change of link stores the finished list and starts a new one. The old list is not
            ' reused, so stored lists are not changed later.
            If Not imgLink.Equals(imgLast) And Not (imgLast.Equals("")) Then
                namesData.Add(imgLast, nameList)
                nameList = New List(Of String)
                errorList = ""
            End If
            nameList.Add(partyName)
            imgLast = imgLink

        End While
        ' The last list is stored only if at least one row was read, so an empty table returns an
        ' empty dictionary.
        If Not imgLast.Equals("") Then namesData.Add(imgLast, nameList)

        odbcReader.Close()
        odbcCmd.Dispose()
        Return namesData
    End Function

    ''' <summary>
    ''' Groups the meeting name of every row into a list per image link. It works the same way as
    ''' loadNotesData but reads the "MeetingName" column.
    ''' </summary>
    Public Function loadCommMinutesLegalNotesData(ByVal conSrc As OdbcConnection, ByVal notesTableName As String, ByVal dataType As String) As Dictionary(Of String, List(Of String))
        Dim notesData As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

        Dim noteList As List(Of String) = New List(Of String)

        Dim odbcCmd As New OdbcCommand()
        odbcCmd.Connection = conSrc

        Dim odbcAdaptor As OdbcDataAdapter = New OdbcDataAdapter()
        Dim sDataTable As New DataTable
        odbcCmd.CommandText = "SELECT * FROM " & notesTableName
        odbcAdaptor.SelectCommand = odbcCmd
        odbcAdaptor.Fill(sDataTable)
        Dim iTotalCount = sDataTable.Rows.Count
        Dim sStatus As Status = New Status(iTotalCount)
        Dim odbcReader As OdbcDataReader = odbcCmd.ExecuteReader()

        Dim note As String
        Dim imgLink As String

        While odbcReader.Read() And Not frmMain.CheckBoxCancel.Checked

            sStatus.incrementCount()
            sStatus.UpdateStatus("Loading " & dataType, False)

            note = GetDataField(odbcReader, "MeetingName")
            imgLink = GetDataField(odbcReader, docImageLinkField)

            ' Same take-out, add and put-back step as in loadNotesData, so rows for a link need
            ' not be adjacent and their order is kept.
            If notesData.ContainsKey(imgLink) Then
                noteList = notesData(imgLink)
                notesData.Remove(imgLink)
            Else
                noteList = New List(Of String)
            End If

            noteList.Add(note)

            notesData.Add(imgLink, noteList)


        End While

        odbcReader.Close()
        odbcCmd.Dispose()
        Return notesData
    End Function

End Module
