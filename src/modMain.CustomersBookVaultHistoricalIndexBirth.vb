' Converts legacy records into the destination SQL Server database for customers, book vault
' images, historical index images and births. Each Convert method first fills a DataTable only to
' count the source rows and size a Status. It then re-executes the same source command as a reader
' and passes each row to its Process method, stopping when the form's cancel box is checked. The
' book vault and historical index Process methods build folder records top-down, looking up each
' folder under its parent's ID and creating it when the lookup returns 0. They then copy or move
' the image into a folder under the resource path from the Options table and store an image
' record. The copy/move mode and the image source root come from controls on frmMain.
Imports System.IO
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController


Partial Module modMain

#Region "Customers"

    ''' <summary>
    ''' Converts one customer row. Each field is read, given a fresh ConversionLog tagged with the
    ''' Customers section, cleaned by Cleaner.cleanText together with the caller's shared logs list,
    ''' and then handed to the CustomersValidator, whose Validate builds the Customer that is
    ''' stored. An exception anywhere before InsertCustomer abandons the whole row, so no customer
    ''' is stored for it, and writes a single exception log.
    ''' </summary>
    Public Sub ProcessCustomers(ByVal dr As OdbcDataReader, ByVal con As SqlConnection, _
                                ByVal status As Status, ByVal logs As List(Of ConversionLog))

        Dim logEntry As ConversionLog
        Dim custName As String
        Dim nameValue As String
        Dim add1 As String
        Dim add2 As String
        Dim city As String
        Dim state As String
        Dim credit As String
        Dim debit As String
        Dim zip As String
        Dim phone As String
        Dim fax As String
        Dim contact As String
        Dim eMail As String
        Dim customerCode As String
        Dim cust As Customer
        Dim validator As New CustomersValidator

        ' Initialised so the Catch message still has a value if reading the Name field itself
        ' throws.
        custName = String.Empty

        Try

            nameValue = GetDataField(dr, "Name")
            ' The raw, uncleaned name is kept for the exception message, so a failing row is
            ' reported by its source name.
            custName = nameValue
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            nameValue = Cleaner.cleanText(nameValue, logs, logEntry)
            validator.setName(nameValue)

            add1 = GetDataField(dr, returnAdd1Field)
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            add1 = Cleaner.cleanText(add1, logs, logEntry)
            validator.setAddress1(add1)

            add2 = GetDataField(dr, returnAdd2Field)
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            add2 = Cleaner.cleanText(add2, logs, logEntry)
            validator.setAddress2(add2)

            city = GetDataField(dr, returnCityField)
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            city = Cleaner.cleanText(city, logs, logEntry)
            validator.setCity(city)

            state = GetDataField(dr, returnStateField)
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            state = Cleaner.cleanText(state, logs, logEntry)
            validator.setState(state)

            zip = GetDataField(dr, returnZipField)
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            zip = Cleaner.cleanText(zip, logs, logEntry)
            validator.setZip(zip)

            phone = GetDataField(dr, "Phone")
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            phone = Cleaner.cleanText(phone, logs, logEntry)
            validator.setPhone(phone)

            fax = GetDataField(dr, "Fax")
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            fax = Cleaner.cleanText(fax, logs, logEntry)
            validator.setFax(fax)

            eMail = GetDataField(dr, "EMail")
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            eMail = Cleaner.cleanText(eMail, logs, logEntry)
            validator.setEMail(eMail)

            contact = GetDataField(dr, "Contact")
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            contact = Cleaner.cleanText(contact, logs, logEntry)
            validator.setContact(contact)

            credit = GetDataField(dr, "CreditCustomer")
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            credit = Cleaner.cleanText(credit, logs, logEntry)
            ' CBool on a string accepts "True"/"False" in any case or numeric text such as "1" or
            ' "0". Empty or other text throws InvalidCastException, which the Catch below turns
            ' into a skipped row.
            validator.setCredit(CBool(credit))

            debit = GetDataField(dr, "DebitCustomer")
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            debit = Cleaner.cleanText(debit, logs, logEntry)
            validator.setDebit(CBool(debit))

            customerCode = GetDataField(dr, "CustomerCode")
            logEntry = New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
            customerCode = Cleaner.cleanText(customerCode, logs, logEntry)
            validator.setExternalID(customerCode)

            cust = validator.Validate

            Dim statusMsg As String = "Converting customer " & cust.CustName
            ' Padding to 75 characters gives every customer status message the same length
            ' whatever the name length.
            status.UpdateStatus(statusMsg.PadRight(75, " "c), False)

            ' The returned ID, or 0 on failure, is ignored here. InsertCustomer catches its own
            ' store errors, so a failed store does not reach this Catch and the logs below are
            ' still flushed.
            InsertCustomer(con, cust)

            ' Logs are stored and cleared only on this path. If an earlier exception skips it, the
            ' entries stay in the caller's list and are stored the next time a customer reaches
            ' this point with the same list.
            If logs.Any Then
                DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

        Catch ex As Exception

            ' Log it
            WriteConversionLog(0, String.Empty, _
                               String.Empty, _
                               String.Empty, _
                               ex.Message, _
                               If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), _
                               "Exception occurred processing customer record for " & custName, _
                               ConversionSections.Customers.ToString, _
                               EventType.Exception.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Stores the customer through Customers.StoreCustomer, then reads back an ID for the Customers
    ''' table through GetNewRecordID. If either step throws, it logs the error and returns 0, so 0
    ''' signals failure to the caller.
    ''' </summary>
    Public Function InsertCustomer(ByVal con As SqlConnection, ByVal c As Customer) As Integer

        Try

            Customers.StoreCustomer(c)

            Return GetNewRecordID(con, "Customers")

        Catch ex As Exception

            ' Log it
            WriteConversionLog(0, String.Empty, _
                               String.Empty, _
                               String.Empty, _
                               ex.Message, _
                               If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), _
                               "Exception occurred writing customer record", _
                               ConversionSections.Customers.ToString, _
                               EventType.Exception.ToString)

            Return 0

        End Try

    End Function

#End Region


#Region "Book Vault"

    ''' <summary>
    ''' Drives the book vault conversion: counts the source rows, then streams them one by one into
    ''' ProcessBookVault, sharing one destination command and one logs list across all rows.
    ''' </summary>
    Public Sub ConvertBookVault(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        Const sqlSrc As String = "SELECT * FROM []"
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim dt As New DataTable
        Dim rowCount, currentRow As Integer
        Dim logs As New List(Of ConversionLog)
        Dim count As Integer = 0

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        cmdSrc.CommandText = sqlSrc

        da.SelectCommand = cmdSrc
        ' The filled table is used only for its row count, which sizes the Status progress. The
        ' rows themselves are read again through the reader below.
        da.Fill(dt)
        rowCount = dt.Rows.Count

        Dim status As New Status(rowCount)
        currentRow = 0

        dr = cmdSrc.ExecuteReader
        Do While dr.Read()
            currentRow += 1

            ' The counter restarts every 1000 rows and becomes the image file number. Rows 1 to
            ' 999 get 1 to 999. Row 1000 resets to 1, row 1500 gets 501 and row 1999 gets 1000, so
            ' after the first block the numbers cycle through 1 to 1000.
            If currentRow Mod 1000 = 0 Then
                count = 0
            End If
            count += 1

            ' Cancel is checked before each row, so the row that sees the box checked is neither
            ' counted nor processed.
            If frmMain.CheckBoxCancel.Checked Then
                status.UpdateMessage("Cancelled", True)
                Exit Do
            End If
            status.incrementCount()
            ProcessBookVault(dr, conDest, cmdDest, status, count, logs)
        Loop

        ' There is no Try block in this method, so an exception from any row propagates out and
        ' skips these close and dispose calls.
        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Converts one book vault row. It turns the row's image path plus a zero-padded folder name
    ''' into a chain of BookVault folder records, resolves the destination directory, and, only when
    ''' the source image exists, stores the image under a numbered name and records it against the
    ''' deepest folder.
    ''' </summary>
    Public Sub ProcessBookVault(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, _
                                ByVal cmdDest As SqlCommand, ByVal status As Status, _
                                ByVal file As Integer, ByVal logs As List(Of ConversionLog))

        Dim validator As New BookVaultValidator
        Dim folderName As String = String.Empty
        Dim imageSrcFolder As String
        ' The file number becomes a four-digit name: 7 gives "0007.tif" and 1000 gives "1000.tif".
        ' The numbers cannot exceed 1000, so the name never grows past four digits.
        Dim newImageName As String = file.ToString.PadLeft(4, "0"c) & ".tif"
        Dim oldImageName As String = String.Empty
        Dim folders As List(Of String)
        Dim currentFolder, bookVaultImagePath, bookVaultFileName, destFolderPath As String
        Dim destinationPath As String
        Dim bookVaultListing As ConversionStorage.Domain.BookVaultListing
        Dim validatorImage As BookVaultImageValidator
        Dim bookVaultImage As BookVaultImage
        Dim bookVaultListingID, bookVaultFolderID, pageNumber As Integer

        Dim imageCopyMoveType As CopyOrMoveImage

        ' Image Listing information
        If Not String.IsNullOrEmpty("Name") Then
            If Not IsDBNull(dr("Name")) Then
                oldImageName = Trim(CType(dr("Name"), String))
            End If
        End If

        ' Names shorter than four characters are zero-padded, so "42" becomes "0042"; longer names
        ' are left unchanged.
        folderName = oldImageName.PadLeft(4, "0"c)

        bookVaultImagePath = String.Empty
        ' The image path is used twice. Before a trailing backslash is added, it forms
        ' destFolderPath: "Deeds\1990" with folder "0042" gives "Book Vault\Deeds\1990\0042".
        ' After that, it is the source subfolder for finding the image and the input to the folder
        ' split.
        If Not IsDBNull(dr(bookVaultImagePathField)) Then
            bookVaultImagePath = Trim(CType(dr(bookVaultImagePathField), String))
        End If

        ' Destination path with image folder included (for making the directory)
        destFolderPath = "Book Vault\" & bookVaultImagePath & "\" & folderName

        ' Just the image path (for checking existence of the image)
        If Not bookVaultImagePath.EndsWith("\") Then
            bookVaultImagePath = bookVaultImagePath & "\"
        End If

        ' Parse the parent folder structure
        folders = New List(Of String)    ' Since one sub folder might not have a corresponding parent folder
        ' After the backslash appended above, the path is never empty and always contains one, so
        ' both tests pass. An empty source path becomes "\" and yields a single empty folder name.
        If Not String.IsNullOrEmpty(bookVaultImagePath) Then
            currentFolder = bookVaultImagePath
            If currentFolder.Contains("\") Then
                ' Each pass cuts off the text up to and including the next backslash and stores it
                ' without that backslash. "Deeds\1990\" yields "Deeds" and then "1990", and the
                ' padded folder name is appended after the loop, giving Deeds, 1990, 0042.
                Do While currentFolder.Contains("\")
                    Dim temp As String
                    temp = currentFolder.Substring(0, currentFolder.IndexOf("\") + 1)
                    currentFolder = currentFolder.Substring(temp.Length, currentFolder.Length - temp.Length)
                    If temp.EndsWith("\") Then
                        temp = temp.Substring(0, temp.Length - 1)
                    End If
                    folders.Add(temp)
                Loop

                If Not String.IsNullOrEmpty(currentFolder) Then
                    folders.Add(currentFolder)
                End If

                ' Add the oid folder
                folders.Add(folderName)

            End If
        End If

        ' The loop walks the list top-down. When it finishes, bookVaultListingID holds the ID of
        ' the last, deepest folder, which is the one the image record is attached to.
        bookVaultFolderID = 0
        bookVaultListingID = 0

        Dim ctr As Integer = 0

        status.UpdateStatus("Converting Book Vault records from " & bookVaultImagePath, False)

        For Each folderName In folders

            ctr += 1

            ' Only the first folder is looked up without a parent. A return of 0 from
            ' GetBookVaultFolderID means no matching folder exists yet.
            If ctr = 1 Then
                ' This is a root level folder with no parent
                bookVaultListingID = GetBookVaultFolderID(conDest, folderName)
                If bookVaultListingID = 0 Then

                    ' Create new book vault folder and store it
                    validator.setName(folderName)
                    bookVaultListing = validator.Validate
                    If Not IsNothing(bookVaultListing) Then
                        ConversionStorage.DataController.BookVaultListing.StoreBookVaultListing(bookVaultListing)
                    End If

                    ' The ID of the stored folder is read back through GetNewRecordID for the
                    ' BookVault table. This call also runs when Validate returned Nothing and
                    ' nothing was stored.
                    bookVaultListingID = GetNewRecordID(conDest, "BookVault")
                End If
            Else
                ' The previous folder's ID becomes the parent, and the lookup matches on name
                ' within that parent. The same name under two different parents therefore gives
                ' two separate records.
                bookVaultFolderID = bookVaultListingID

                ' Check to see if book vault folder already exists
                bookVaultListingID = GetBookVaultFolderID(conDest, folderName, bookVaultFolderID)
                If bookVaultListingID = 0 Then
                    ' Create new book vault folder and store it
                    validator.setName(folderName)
                    ' One validator instance is reused for every folder, so setName and
                    ' setParentID overwrite the previous folder's values before each Validate.
                    validator.setParentID(bookVaultFolderID)
                    bookVaultListing = validator.Validate
                    If Not IsNothing(bookVaultListing) Then
                        ConversionStorage.DataController.BookVaultListing.StoreBookVaultListing(bookVaultListing)
                    End If

                    bookVaultListingID = GetNewRecordID(conDest, "BookVault")
                End If

            End If

        Next

        imageSrcFolder = frmMain.txtSrcImages.Text
        ' Append param with final slash
        If Not imageSrcFolder.EndsWith("\") Then
            imageSrcFolder &= "\"
        End If

        ' Now add the Image record
        validatorImage = New BookVaultImageValidator

        ' Radio buttons map to modes: radCopy gives CopyOverwrite, radCopySkip gives CopySkip, and
        ' anything else gives Move.
        If frmMain.radCopy.Checked Then
            imageCopyMoveType = CopyOrMoveImage.CopyOverwrite
        ElseIf frmMain.radCopySkip.Checked Then
            imageCopyMoveType = CopyOrMoveImage.CopySkip
        Else
            imageCopyMoveType = CopyOrMoveImage.Move
        End If

        Dim resourceSQL As String = "SELECT OptionValue FROM Options WHERE OptionKey = '" & "resource_path" & "'"
        cmdDest.CommandText = resourceSQL
        ' The resource root is read from the Options table again for every record. A value of
        ' "D:\Res" gives "D:\Res\Images\", and the relative folder path is appended below.
        destinationPath = cmdDest.ExecuteScalar & "\Images\"

        bookVaultFileName = String.Empty
        If Not IsDBNull(dr(bookVaultFileNameField)) Then
            bookVaultFileName = Trim(CType(dr(bookVaultFileNameField), String))
        End If

        pageNumber = 1
        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                pageNumber = Val(dr("") & "")
            End If
        End If

        ' Be sure to include the folder name in this final destination path
        destinationPath &= destFolderPath
        ' For the example path this creates "D:\Res\Images\Book Vault\Deeds\1990\0042", including
        ' any missing intermediate directories. It runs even when the source image turns out to be
        ' missing.
        If Not Directory.Exists(destinationPath) Then
            Directory.CreateDirectory(destinationPath)
        End If

        ' The source is the form's image root, then the image subfolder, then the file name, for
        ' example "C:\Src\" + "Deeds\1990\" + "img1.tif". When that file is absent, nothing is
        ' copied and no image record is written, but the folder records and the directory created
        ' above remain.
        If IO.File.Exists(imageSrcFolder & bookVaultImagePath & bookVaultFileName) Then
            ' Copy the image file to the new location and rename it
            StoreBookVaultImage(imageSrcFolder & bookVaultImagePath & bookVaultFileName, destinationPath & "\" & newImageName, imageCopyMoveType)

            ' Add the image record
            validatorImage.setBookVaultListingID(bookVaultListingID)
            ' The record keeps the numbered destination name and the path relative to the resource
            ' root, not the original file name or an absolute path.
            validatorImage.setFileName(newImageName)
            validatorImage.setRelativePath(destFolderPath)
            validatorImage.setPageNumber(pageNumber)
            bookVaultImage = New BookVaultImage
            bookVaultImage = validatorImage.Validate
            BookVaultImages.StoreBookVaultImage(bookVaultImage)

        End If

    End Sub

#End Region


#Region "Historical Index"

    ''' <summary>
    ''' Same row-driving pattern as ConvertBookVault, but the source is read through OleDb from
    ''' tblNewIndex, and each row goes to ProcessHistoricalIndex.
    ''' </summary>
    Public Sub ConvertHistoricalIndex(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlConnection)

        Const sqlSrc As String = "SELECT * FROM tblNewIndex"
        Dim cmdSrc As New OleDb.OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim da As New OleDb.OleDbDataAdapter
        Dim dr As OleDb.OleDbDataReader
        Dim dt As New DataTable
        Dim rowCount, currentRow As Integer
        Dim logs As New List(Of ConversionLog)
        Dim count As Integer = 0

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        cmdSrc.CommandText = sqlSrc

        da.SelectCommand = cmdSrc
        ' Filled only for the row count that sizes Status; the reader below reads the rows again.
        da.Fill(dt)
        rowCount = dt.Rows.Count

        Dim status As New Status(rowCount)
        currentRow = 0

        dr = cmdSrc.ExecuteReader
        Do While dr.Read()
            currentRow += 1

            ' Same 1000-row cycle as the book vault loop, producing file numbers from 1 to 1000
            ' for the image names.
            If currentRow Mod 1000 = 0 Then
                count = 0
            End If
            count += 1

            If frmMain.CheckBoxCancel.Checked Then
                status.UpdateMessage("Cancelled", True)
                Exit Do
            End If
            status.incrementCount()
            ProcessHistoricalIndex(dr, conDest, cmdDest, status, count, logs)
        Loop

        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Converts one historical index row in the same way as ProcessBookVault, with three
    ''' differences. The folder chain comes only from the image path, with no extra padded folder
    ''' appended. The destination is under "Historical Index". The page number defaults to 0 rather
    ''' than 1.
    ''' </summary>
    Public Sub ProcessHistoricalIndex(ByVal dr As OleDb.OleDbDataReader, ByVal conDest As SqlConnection, _
                                      ByVal cmdDest As SqlCommand, ByVal status As Status, _
                                      ByVal file As Integer, ByVal logs As List(Of ConversionLog))

        Dim validator As New HistoricalIndexListingValidator
        Dim folderName As String = String.Empty
        Dim imageSrcFolder As String
        Dim newImageName, listingFolderName1, listingFolderName2 As String
        Dim folders As List(Of String)
        Dim currentFolder, bookVaultImagePath, bookVaultFileName, destFolderPath As String
        Dim destinationPath As String
        Dim indexListing As HistoricalIndexListing
        Dim validatorImage As HistoricalIndexImageValidator
        Dim indexImage As ConversionStorage.Domain.HistoricalIndexImage
        Dim indexListingID, indexFolderID, pageNumber As Integer
        Dim imageCopyMoveType As CopyOrMoveImage

        ' Indexing folder structure
        newImageName = file.ToString.PadLeft(4, "0"c) & ".tif"
        folderName = String.Empty
        listingFolderName1 = String.Empty
        listingFolderName2 = String.Empty

        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                listingFolderName1 = Trim(CType(dr(""), String))
            End If
        End If

        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                listingFolderName2 = Trim(CType(dr(""), String))
            End If
        End If

        ' Equal names, including two empty ones, give that name. Two different non-empty names are
        ' joined, so "Smith" and "Jones" give "Smith - Jones". If exactly one is empty, the name
        ' stays empty.
        If listingFolderName1 = listingFolderName2 Then
            folderName = listingFolderName1
        Else
            If Not String.IsNullOrEmpty(listingFolderName1) AndAlso _
               Not String.IsNullOrEmpty(listingFolderName2) Then
                folderName = listingFolderName1 & " - " & listingFolderName2
            End If
        End If

        ' Here destFolderPath is "Historical Index\" plus the image path alone, so "Deeds\1990"
        ' gives "Historical Index\Deeds\1990".
        bookVaultImagePath = String.Empty
        If Not IsDBNull(dr("")) Then
            bookVaultImagePath = Trim(CType(dr(""), String))
        End If

        ' Destination path with image folder included (for making the directory)
        destFolderPath = "Historical Index\" & bookVaultImagePath
        ' Just the image path (for checking existence of the image)
        If Not bookVaultImagePath.EndsWith("\") Then
            bookVaultImagePath = bookVaultImagePath & "\"
        End If

        ' Parse the parent folder structure
        folders = New List(Of String)    ' Since one sub folder might not have a corresponding parent folder
        ' Same split as the book vault code: "Deeds\1990\" yields Deeds and 1990, and nothing is
        ' appended after them.
        If Not String.IsNullOrEmpty(bookVaultImagePath) Then
            currentFolder = bookVaultImagePath
            If currentFolder.Contains("\") Then
                Do While currentFolder.Contains("\")
                    Dim temp As String
                    temp = currentFolder.Substring(0, currentFolder.IndexOf("\") + 1)
                    currentFolder = currentFolder.Substring(temp.Length, currentFolder.Length - temp.Length)
                    If temp.EndsWith("\") Then
                        temp = temp.Substring(0, temp.Length - 1)
                    End If
                    folders.Add(temp)
                Loop

                If Not String.IsNullOrEmpty(currentFolder) Then
                    folders.Add(currentFolder)
                End If

            End If
        End If

        ' After the loop, indexListingID holds the deepest folder's ID, or stays 0 if the folder
        ' list is empty.
        indexFolderID = 0
        indexListingID = 0

        Dim ctr As Integer = 0
        status.UpdateStatus("Converting Historical Index records from " & bookVaultImagePath, False)

        For Each folderName In folders

            ctr += 1

            If ctr = 1 Then
                ' This is a root level folder with no parent
                indexListingID = GetHistoricalFolderID(conDest, folderName)
                If indexListingID = 0 Then

                    ' Create new index folder and store it
                    validator.setName(folderName)
                    indexListing = validator.Validate
                    If Not IsNothing(indexListing) Then
                        HistoricalIndexListings.StoreHistoricalIndexListing(indexListing)
                    End If

                    indexListingID = GetNewRecordID(conDest, "HistoricalIndexListings")
                End If
            Else
                ' The previous folder's ID becomes the parent, and GetHistoricalFolderID matches
                ' the name within that parent only.
                indexFolderID = indexListingID

                ' Check to see if index folder already exists
                indexListingID = GetHistoricalFolderID(conDest, folderName, indexFolderID)
                If indexListingID = 0 Then
                    ' Create new index folder under the parent and store it
                    validator.setName(folderName)
                    validator.setParentID(indexFolderID)
                    indexListing = validator.Validate
                    If Not IsNothing(indexListing) Then
                        HistoricalIndexListings.StoreHistoricalIndexListing(indexListing)
                    End If
                    ' Read back through GetNewRecordID for HistoricalIndexListings, whether or not
                    ' Validate produced a listing to store.
                    indexListingID = GetNewRecordID(conDest, "HistoricalIndexListings")
                End If
            End If

        Next


        imageSrcFolder = frmMain.txtSrcImages.Text
        ' Append param with final slash
        If Not imageSrcFolder.EndsWith("\") Then
            imageSrcFolder &= "\"
        End If

        ' Now add the Image record
        validatorImage = New HistoricalIndexImageValidator

        If frmMain.radCopy.Checked Then
            imageCopyMoveType = CopyOrMoveImage.CopyOverwrite
        ElseIf frmMain.radCopySkip.Checked Then
            imageCopyMoveType = CopyOrMoveImage.CopySkip
        Else
            imageCopyMoveType = CopyOrMoveImage.Move
        End If

        Dim resourceSQL As String = "SELECT OptionValue FROM Options WHERE OptionKey = '" & "resource_path" & "'"
        cmdDest.CommandText = resourceSQL
        ' The resource root is re-read for each record, exactly as in the book vault code.
        destinationPath = cmdDest.ExecuteScalar & "\Images\"

        bookVaultFileName = String.Empty
        If Not IsDBNull(dr("")) Then
            bookVaultFileName = Trim(CType(dr(""), String))
        End If

        ' Val reads leading digits only: "12" gives 12, "3b" gives 3, and text with no leading
        ' digits gives 0. Appending "" turns the field value into text before parsing.
        pageNumber = 0
        If Not IsDBNull(dr("")) Then
            pageNumber = Val(dr("") & "")
        End If

        ' Be sure to include the folder name in this final destination path
        destinationPath &= destFolderPath
        If Not Directory.Exists(destinationPath) Then
            Directory.CreateDirectory(destinationPath)
        End If

        ' The image is stored and recorded only when the source file exists. The destination
        ' directory has already been created either way.
        If IO.File.Exists(imageSrcFolder & bookVaultImagePath & bookVaultFileName) Then
            ' Copy the image file to the new location and rename it 

            StoreHistoricalIndexImage(imageSrcFolder & bookVaultImagePath & bookVaultFileName, destinationPath & "\" & newImageName, imageCopyMoveType)

            ' Add the image record
            validatorImage.setIndexListingID(indexListingID)
            validatorImage.setFileName(newImageName)
            validatorImage.setRelativePath(destFolderPath)
            validatorImage.setPageNumber(pageNumber)
            indexImage = New ConversionStorage.Domain.HistoricalIndexImage
            indexImage = validatorImage.Validate
            HistoricalIndexImages.StoreHistoricalIndexImage(indexImage)

        End If

    End Sub

#End Region

#Region "Births"

    ''' <summary>
    ''' Drives the birth conversion. It first sets the image source, copy mode and destination as
    ''' module-level state, then loads address, notes and party lookups from their own tables. It
    ''' then streams each document row to ProcessBirth with whatever lookup entries match the row's
    ''' image link.
    ''' </summary>
    Public Sub ConvertBirth(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim addresses As Dictionary(Of String, Dictionary(Of String, String))
        Dim parties As Dictionary(Of String, Dictionary(Of String, String))
        Dim notes As Dictionary(Of String, List(Of String))

        Dim da As New OdbcDataAdapter
        Dim dt As New DataTable
        Dim logs As New List(Of ConversionLog)

        ' Connection handlers
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' Appending String.Empty turns a Nothing text value into "". An empty value gets no
        ' trailing backslash, so imageSourcePath is just the birth folder name.
        Dim src As String = frmMain.txtSrcImages.Text & String.Empty
        If Not String.IsNullOrEmpty(src) AndAlso Not src.EndsWith("\") Then
            src &= "\"
        End If
        ' Assigned to a module-level field, not a local, and set once before any row is processed.
        imageSourcePath = src & birthSourceImageFolder

        ' The mapping differs from the book vault and historical index code: here radMove selects
        ' Move, and the fallback when neither radMove nor radCopySkip is checked is CopyOverwrite.
        If frmMain.radMove.Checked Then
            imageCopyMoveType = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            imageCopyMoveType = CopyOrMoveImage.CopySkip
        Else
            imageCopyMoveType = CopyOrMoveImage.CopyOverwrite
        End If

        ' Get destination path
        Dim resourceSQL As String = "SELECT OptionValue FROM Options WHERE OptionKey = '" & "resource_path" & "'"
        cmdDest.CommandText = resourceSQL
        ' Also module-level, set once per conversion rather than once per record as in the book
        ' vault and historical index code.
        destinationPath = cmdDest.ExecuteScalar & "\Images\"

        ' All three lookups are built before the document reader opens. Each row then finds its
        ' entries by its image link value.
        addresses = loadAddressData(conSrc, birthMailBackTable, "Birth Addresses")
        notes = loadNotesData(conSrc, birthNotesTable, "Birth Notes Data")
        parties = loadBirthNamesData(conSrc, logs, birthPartiesTable, "Birth Party Names")

        Dim ctr As Integer = 0
        Dim strSQLsrc = "SELECT * FROM [Births Index_DOCS.TXT]"

        cmdSrc.CommandText = strSQLsrc
        da.SelectCommand = cmdSrc
        da.Fill(dt)
        ' Only the row count is used, to size Status; the reader re-executes the same command
        ' below.
        ctr = dt.Rows.Count
        Dim status As New Status(ctr)
        ' Do the migration
        Dim dr As OdbcDataReader
        Dim docImageLink As String
        Dim addressInfo As Dictionary(Of String, String)
        Dim partiesInfo As Dictionary(Of String, String)
        Dim notesInfo As List(Of String)

        dr = cmdSrc.ExecuteReader

        ' Unlike the other loops, no row counter or file number is passed on; cancel is checked
        ' before each document.
        Do While dr.Read

            If frmMain.CheckBoxCancel.Checked Then
                status.UpdateMessage("Cancelled", True)
                Exit Do
            End If
            status.incrementCount()
            status.UpdateStatus("Converting Birth Doc# " & FixDocumentNumbers(GetDataField(dr, "DocNumber")), False)

            ' Get address info, set to nothing if not found
            docImageLink = GetDataField(dr, docImageLinkField)

            addressInfo = New Dictionary(Of String, String)
            Try
                ' The dictionary indexer throws KeyNotFoundException for a missing key, and the
                ' Catch turns that into Nothing. The empty dictionary created just above is
                ' replaced in both cases, so ProcessBirth receives either the matching entry or
                ' Nothing.
                addressInfo = addresses(docImageLink)
            Catch ex As Exception
                addressInfo = Nothing
            End Try

            ' Get parties info, set to nothing if not found
            partiesInfo = New Dictionary(Of String, String)
            Try
                partiesInfo = parties(docImageLink)
            Catch ex As Exception
                partiesInfo = Nothing
            End Try

            ' Get notes info, set to nothing if not found
            notesInfo = New List(Of String)
            Try
                notesInfo = notes(docImageLink)
            Catch ex As Exception
                notesInfo = Nothing
            End Try

            ' Create the document record
            ProcessBirth(dr, conSrc, conDest, True, logs, addressInfo, partiesInfo, notesInfo)

        Loop

        ' These close and dispose calls run only when the loop ends normally or is cancelled.
        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region

End Module
