' Converts real-property image records and commissioners minutes from an ODBC text source into the
' destination SQL Server database, copying or moving numbered TIF page files into the destination
' resource folder. ConvertImages reads the source folder and the copy/move choice from the main
' form and looks up the destination root in the Options table. It then walks every source row and
' hands rows flagged as having images to ProcessImages. ProcessImages finds the destination
' document, probes its TIF pages in order and passes each validated page to SetAndMoveImages. The
' Convert methods set the module fields imageSourcePath, destinationPath and imageCopyMoveType,
' which the later steps read, so they must run first.
Option Explicit On

Imports ObneLin.GlobalMethods
Imports System.IO
Imports System.Deployment.Application
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain

Partial Module modMain

#Region "Images"

    'Common Values for Tables

    ''' <summary>
    ''' Converts the images.
    ''' </summary>
    ''' <param name="conSrc">The con SRC.</param>
    ''' <param name="sqlDestConnection">The SQL dest connection.</param>
    Public Sub ConvertImages(ByVal conSrc As Odbc.OdbcConnection, ByVal sqlDestConnection As SqlClient.SqlConnection)
        ' Filled only when the row count comes from the data adapter below.
        Dim dt As New DataTable
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim srcImagesPath As String
        Dim recCount As Integer = 0
        Dim query As String = String.Empty
        Dim status As Status
        Dim logs = New List(Of ConversionStorage.Domain.ConversionLog)
        ' Declared As Object, so calls on these two commands and the adapter are late-bound and
        ' resolved at run time.
        Dim cmdSrc As Object = New Odbc.OdbcCommand
        Dim odbcCmd As Object = New Odbc.OdbcCommand
        Dim daSrc As Object = New Odbc.OdbcDataAdapter
        cmdSrc.Connection = conSrc
        odbcCmd.Connection = conSrc
        sqlCmd.Connection = sqlDestConnection

        ' Appending an empty string guarantees a non-Nothing String for the checks that follow.
        srcImagesPath = frmMain.txtSrcImages.Text & ""
        ' Adds a trailing backslash unless the path is empty or already ends in one; "C:\Src"
        ' becomes "C:\Src\", while "" stays "", leaving realPropertySourceImageFolder alone as a
        ' relative path.
        If (String.IsNullOrEmpty(srcImagesPath) OrElse srcImagesPath.EndsWith("\")) = False Then srcImagesPath &= "\"
        imageSourcePath = srcImagesPath & realPropertySourceImageFolder
        ' Any state other than Move or CopySkip falls through to CopyOverwrite; the single-image
        ' SetAndMoveImages reads this module field rather than taking a parameter.
        If frmMain.radMove.Checked Then
            imageCopyMoveType = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            imageCopyMoveType = CopyOrMoveImage.CopySkip
        Else
            imageCopyMoveType = CopyOrMoveImage.CopyOverwrite
        End If
        query = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        sqlCmd.CommandText = query
        ' The resource_path value plus "\Images\"; if the query returns no row, concatenation with
        ' Nothing leaves just "\Images\". ProcessImages builds page destinations from this module
        ' field.
        destinationPath = sqlCmd.ExecuteScalar & "\Images\"

        query = "SELECT * FROM [Real Property_DOCS.TXT]"
        cmdSrc.CommandText = query

        ' The count only sizes the progress status. COUNT(*) is used when network-deployed or when
        ' the data-table option is off; otherwise the whole table is loaded into memory just to
        ' count it. Val turns an empty or non-numeric result into 0.
        If (ApplicationDeployment.IsNetworkDeployed) Or (frmMain.chkDataTable.Checked = False) Then
            odbcCmd.CommandText = "SELECT COUNT(*) FROM [Real Property_DOCS.TXT]"
            recCount = CInt(Val(odbcCmd.ExecuteScalar() & ""))
        Else
            daSrc.SelectCommand = cmdSrc
            ' A timeout of 0 lets the fill run without a time limit.
            daSrc.SelectCommand.CommandTimeout = 0
            daSrc.Fill(dt)
            recCount = dt.Rows.Count
        End If

        status = New Status(recCount)
        ' A separate reader runs the same SELECT, independent of the count above.
        Dim dataReader As Odbc.OdbcDataReader = cmdSrc.executeReader()
        ' And does not short-circuit, so Read is still called and advances once more when cancel
        ' is checked.
        While (dataReader.Read And frmMain.CheckBoxCancel.Checked = False)
            status.incrementCount()
            status.UpdateStatus("Converting Imgs Doc " & FixDocumentNumbers(GetDataField(dataReader, "DocNumber")), False)
            ' Only rows whose image-exists field starts with an uppercase "Y" are processed.
            If GetDataField(dataReader, imageExistsField).StartsWith("Y") Then
                ' The shared sqlCmd gets its CommandText overwritten inside ProcessImages; logs is
                ' flushed and cleared there.
                ProcessImages(dataReader, sqlDestConnection, sqlCmd, srcImagesPath, destinationPath, imageCopyMoveType, logs)
            End If
        End While
        dataReader.Close()
        cmdSrc.Dispose()
        sqlCmd.Dispose()
        odbcCmd.Dispose()
    End Sub

    ''' <summary>
    ''' Handles one source row. It maps the row's image link to a destination DocID via GetKeyId,
    ''' and a DocID of 0 or less skips the row without logging. It then copies every consecutive
    ''' page file and stores any logs.
    ''' </summary>
    Public Sub ProcessImages(ByVal dataReader As Object, ByVal sqlDestConnection As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal srcPath As String, ByVal destPath As String, ByVal copyMoveType As CopyOrMoveImage, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim query As String = String.Empty
        Dim log = New ConversionStorage.Domain.ConversionLog
        Dim imgValidator = New ImagesValidator()
        Dim images = New List(Of ConversionStorage.Domain.Image)
        Dim docNumber As String = ""
        Dim docID As Integer = 0
        Try
            Dim imgLink As String = GetDataField(dataReader, docImageLinkField)
            docID = GetKeyId(sqlDestConnection, imgLink)

            If docID > 0 Then
                query = "SELECT DepartmentID FROM Documents WHERE DocID = " & docID
                cmdDest.CommandText = query
                ' A missing department comes back as 0 through Val.
                Dim depID As Integer = CInt(Val(cmdDest.ExecuteScalar & ""))
                Dim deptName As String = GetDeptName(sqlDestConnection, depID)
                docNumber = GetDocNumber(sqlDestConnection, docID)
                log.DocID = docID
                log.DocNumber = docNumber
                log.ConversionSection = ConversionSections.Images.ToString()
                imgValidator.setDocID(docID)
                ' With only Case Else, this block runs for every link.
                Select Case imgLink
                    Case Else
                        Dim fileName As String = imgLink
                        ' The page folder is named by the link's first four characters, e.g. link
                        ' "ABCD1234" gives imageSourcePath & "\ABCD\"; a link shorter than four
                        ' characters throws and lands in the Catch below.
                        Dim imgSrcPath As String = imageSourcePath & "\" & fileName.Substring(0, 4) & "\"
                        Dim recDate As Date = GetRecordDate(sqlDestConnection, docID)
                        ' In .NET custom formats "\\" yields a literal backslash, so this produces
                        ' department\year\abbreviated-month\day as the relative destination
                        ' folder.
                        Dim imgDestPath As String = deptName & "\" & Format(recDate, "yyyy\\MMM\\dd")
                        imgValidator.setRelativePath(imgDestPath)
                        Dim pageNumber As Integer = 1
                        ' Source page names are the link, "_", a four-digit page and ".TIF", so
                        ' page 1 is "ABCD1234_0001.TIF".
                        Dim tifFile As String = fileName & "_" & pageNumber.ToString.PadLeft(4, "0"c) + ".TIF"
                        ' A missing first page is logged only for network-deployed runs. In either
                        ' case the loop below then does nothing.
                        If pageNumber = 1 And IO.File.Exists(imgSrcPath & tifFile) = False Then
                            If ApplicationDeployment.IsNetworkDeployed Then
                                Dim log2 = New ConversionStorage.Domain.ConversionLog

                                log2.DocNumber = docNumber
                                log2.DocID = docID
                                log2.OriginalValue = tifFile
                                log2.NewValue = ""
                                log2.Exception = ""
                                log2.InnerException = ""
                                log2.Comment = "Missing Image File"
                                log2.ConversionSection = ConversionSections.Images.ToString()
                                log2.Type = EventType.File_Not_Found.ToString()
                                logs.Add(log2)
                            End If
                        End If
                        ' Probes pages in sequence and stops at the first gap, so with _0001,
                        ' _0002 and _0004 present only two pages are processed.
                        Do Until Not IO.File.Exists(imgSrcPath & tifFile)
                            imgValidator.setDocID(docID)
                            imgValidator.setPageNumber(pageNumber)
                            ' Destination names use the destination document number and a
                            ' lowercase extension, e.g. docNumber-0001.tif.
                            imgValidator.setFileName(docNumber & "-" & pageNumber.ToString.PadLeft(4, "0"c) + ".tif")
                            imgValidator.setRelativePath(imgDestPath)
                            Dim pageImage = New ConversionStorage.Domain.Image()
                            ' When Validate returns Nothing, the page is skipped but the page
                            ' counter still advances.
                            pageImage = imgValidator.Validate()
                            If (IsNothing(pageImage) = False) Then
                                SetAndMoveImages(pageImage, imgSrcPath & tifFile, destinationPath & imgDestPath, sqlDestConnection)
                            End If
                            pageNumber = pageNumber + 1
                            tifFile = fileName & "_" & pageNumber.ToString.PadLeft(4, "0"c) + ".TIF"

                        Loop
                        ' The loop exits one past the last page found, so this gives the page
                        ' count: 0 when page 1 was missing.
                        pageNumber = pageNumber - 1
                        If pageNumber > 0 Then
                            imgValidator.setPageNumber(pageNumber)
                        End If
                End Select
            End If
        Catch ex As Exception

            ' Any failure ends this document and records only the exception message; pages already
            ' placed and stored stay as they are.
            Dim log2 = New ConversionStorage.Domain.ConversionLog

            log2.DocNumber = docNumber
            log2.DocID = docID
            log2.OriginalValue = ""
            log2.NewValue = ""
            log2.Exception = ex.Message
            log2.InnerException = ""
            log2.Comment = "Exception Processing Images"
            log2.ConversionSection = ConversionSections.Images.ToString()
            log2.Type = EventType.Exception.ToString()
            logs.Add(log2)
        End Try
        ' Flushing and clearing after each document keeps the shared list from storing the same
        ' entries twice.
        If (logs.Any()) Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Sets the and move images.
    ''' </summary>
    ''' <param name="img">The img.</param>
    ''' <param name="sourceFile">The source file.</param>
    ''' <param name="dest">The dest.</param>
    ''' <param name="con">The con.</param>
    Public Sub SetAndMoveImages(ByVal img As ConversionStorage.Domain.Image, ByVal sourceFile As String, ByVal dest As String, ByVal con As SqlClient.SqlConnection)
        ' Copy or move behaviour comes from the module field imageCopyMoveType, set by the Convert
        ' methods.
        Dim documentId As Integer = img.DocID
        Dim pageNumber As Integer = img.PageNumber
        Dim fileName As String = img.FileName
        'If destination folder doesn't exist, create the destination folder.
        If Not Directory.Exists(dest) Then
            ' CreateDirectory also creates any missing parent folders of dest.
            Directory.CreateDirectory(dest)
        End If

        ' When the source file is gone, nothing is copied and no image row is stored.
        If File.Exists(sourceFile) Then
            'move file
            If imageCopyMoveType = CopyOrMoveImage.Move Then
                Try
                    ' Any move failure is logged with this message and processing continues, so
                    ' the image row below is still stored.
                    System.IO.File.Move(sourceFile, dest & "\" & fileName)
                Catch ex As Exception
                    frmMain.WriteLogEntry(fileName & " image file already exists")
                End Try

            ElseIf imageCopyMoveType = CopyOrMoveImage.CopySkip Then
                Try
                    ' Overwrite False makes the copy throw when the target exists, which is how
                    ' CopySkip leaves existing files untouched.
                    File.Copy(sourceFile, dest & "\" & fileName, False)
                Catch ex As Exception
                    frmMain.WriteLogEntry(fileName & " image file already exists")
                End Try
            Else
                ' CopyOverwrite copies with overwrite True either way; only the branch where the
                ' target already exists catches a failure.
                If File.Exists(dest & "\" & fileName) Then
                    Try
                        File.Copy(sourceFile, dest & "\" & fileName, True)
                    Catch ex As Exception
                        frmMain.WriteLogEntry("Overwriting file " & fileName)
                    End Try
                Else
                    File.Copy(sourceFile, dest & "\" & fileName, True)
                End If
            End If
            ' The image row is inserted and the document page count refreshed only when no row
            ' exists for this document and page, so a rerun recopies files without adding
            ' duplicate rows.
            If ImageExists(con, documentId, pageNumber) = False Then
                Images.StoreImage(img)
                UpdateDocPages(con, documentId, GetDocPages(con, documentId))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Source files are named by an eight-digit counter starting at srcFileVal, one per image in
    ''' list order: srcFileVal 41 with three images reads 00000041.tif to 00000043.tif. src must end
    ''' with a separator, because the name is appended directly.
    ''' </summary>
    Public Sub SetAndMoveImages(ByVal images As List(Of ConversionStorage.Domain.Image), ByVal srcFileVal As Integer, ByVal src As String, ByVal dest As String, ByVal con As SqlClient.SqlConnection, ByVal copyOrMove As CopyOrMoveImage)
        ' Starting one below means the first increment lands on srcFileVal.
        Dim fileVal As Integer = srcFileVal - 1
        For Each img In images
            fileVal += 1
            Dim fileName As String = fileVal.ToString.PadLeft(8, "0"c) & ".tif"
            Dim documentId As Integer = img.DocID
            Dim pageNumber As Integer = img.PageNumber
            'If destination folder doesn't exist, create the destination folder.
            If Not Directory.Exists(dest) Then
                Directory.CreateDirectory(dest)
            End If

            ' A missing source file is skipped, but the counter has already advanced, so later
            ' images keep their positions.
            If File.Exists(src & fileName) Then
                'move file
                If copyOrMove = CopyOrMoveImage.Move Then
                    Try
                        System.IO.File.Move(src & fileName, dest & "\" & img.FileName)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(img.FileName & " image file already exists")
                    End Try

                ElseIf copyOrMove = CopyOrMoveImage.CopySkip Then
                    Try
                        File.Copy(src & fileName, dest & "\" & img.FileName, False)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(img.FileName & " image file already exists")
                    End Try
                Else
                    If File.Exists(dest & "\" & img.FileName) Then
                        Try
                            File.Copy(src & fileName, dest & "\" & img.FileName, True)
                        Catch ex As Exception
                            frmMain.WriteLogEntry("Overwriting file " & img.FileName)
                        End Try
                    Else
                        File.Copy(src & fileName, dest & "\" & img.FileName, True)
                    End If
                End If
                If ImageExists(con, documentId, pageNumber) = False Then
                    ConversionStorage.DataController.Images.StoreImage(img)
                    UpdateDocPages(con, documentId, GetDocPages(con, documentId))
                End If
            End If
        Next
    End Sub

#End Region
#Region "Commissioners Minutes"

    ''' <summary>
    ''' Same setup as ConvertImages using the minutes image folder. Party names and legal notes are
    ''' loaded once into dictionaries keyed by image link, and each source row is handed, with its
    ''' matching lists, to ProcessCommissionersMinutes.
    ''' </summary>
    Public Sub ConvertCommissionersMinutes(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc = New Odbc.OdbcCommand
        Dim cmdDest = New SqlClient.SqlCommand
        Dim daSrc = New Odbc.OdbcDataAdapter
        Dim dtSrc = New DataTable
        Dim sqlStr As String
        Dim link As String
        Dim srcImagesPath As String
        Dim status As Status
        Dim logs = New List(Of ConversionStorage.Domain.ConversionLog)
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        srcImagesPath = frmMain.txtSrcImages.Text & ""
        If (String.IsNullOrEmpty(srcImagesPath) OrElse srcImagesPath.EndsWith("\")) = False Then srcImagesPath &= "\"
        imageSourcePath = srcImagesPath & commissionerMinutesSourceImageFolder
        If frmMain.radMove.Checked Then
            imageCopyMoveType = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            imageCopyMoveType = CopyOrMoveImage.CopySkip
        Else
            imageCopyMoveType = CopyOrMoveImage.CopyOverwrite
        End If
        sqlStr = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = sqlStr
        destinationPath = cmdDest.ExecuteScalar & "\Images\"

        Dim partyNames As Dictionary(Of String, List(Of String)) = loadCommisionMinutesNamesData(conSrc, logs, comMinutesPartiesTable, "Commissioners Minutes Party Names")
        Dim legalData As Dictionary(Of String, List(Of String)) = loadCommMinutesLegalNotesData(conSrc, comMinutesLegalTable, "Commissioners Minutes Legal Data")
        Dim rowCount As Integer = 0
        sqlStr = "SELECT * FROM [Commissioner Courts_DOCS.TXT]"
        cmdSrc.CommandText = sqlStr
        daSrc.SelectCommand = cmdSrc
        ' The whole table is always loaded here just to count rows for the status; the reader
        ' below queries again.
        daSrc.Fill(dtSrc)
        rowCount = dtSrc.Rows.Count
        status = New Status(rowCount)
        Dim dataReader = cmdSrc.ExecuteReader
        While (dataReader.Read)
            ' Cancel is checked after each successful Read, and a "Cancelled" message is shown
            ' before leaving the loop.
            If frmMain.CheckBoxCancel.Checked Then
                status.UpdateMessage("Cancelled", True)
                Exit While
            End If
            status.incrementCount()
            status.UpdateStatus("Converting Comm Min Doc# " & FixDocumentNumbers(GetDataField(dataReader, "DocNumber")), False)
            link = GetDataField(dataReader, docImageLinkField)
            Dim officials As New List(Of String)
            Try
                ' Item throws for an unknown or Nothing link; the Catch turns that into Nothing,
                ' so rows without parties or notes pass Nothing onward.
                officials = partyNames.Item(link)
            Catch ex As Exception
                officials = Nothing
            End Try
            Dim legalNotes As New List(Of String)
            Try
                legalNotes = legalData.Item(link)
            Catch ex As Exception
                legalNotes = Nothing
            End Try

            ' The shared logs list is passed through for the called method to fill.
            ProcessCommissionersMinutes(dataReader, conSrc, conDest, True, logs, officials, legalNotes)

        End While
        ' The reader must be closed before the commands that opened it are disposed.
        dataReader.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region

End Module
