Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient

''' <summary>
''' The main window: the connections, one check box per section, and Convert, which runs the
''' checked sections in order and writes each one's start, end or error to the log list.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' The sections in the order they run: instruments first, then documents, then what looks
    ''' documents up by image link, and brands before their parties and legals.
    ''' </summary>
    Private ReadOnly sections As New List(Of KeyValuePair(Of String, Action(Of OdbcConnection, SqlConnection))) From {
        Section("Instruments", AddressOf ConvertInstruments),
        Section("Real Property documents", AddressOf ConvertDocuments),
        Section("Mailback", AddressOf ConvertMailback),
        Section("Document parties", AddressOf ConvertDocumentParties),
        Section("Document legals", AddressOf ConvertDocumentLegals),
        Section("Images", AddressOf ConvertImages),
        Section("Births", AddressOf ConvertBirth),
        Section("Deaths", AddressOf ConvertDeath),
        Section("Brands", AddressOf ConvertBrands),
        Section("Brand parties", AddressOf ConvertBrandParties),
        Section("Brand legals", AddressOf ConvertBrandLegals),
        Section("Marriage licenses", AddressOf ConvertMarriageLicenses),
        Section("Commissioners' minutes", AddressOf ConvertCommissionersMinutes),
        Section("Military discharges", AddressOf ConvertMilitary),
        Section("Customers", AddressOf ConvertCustomers),
        Section("Subdivisions", AddressOf ConvertSubdivisions),
        Section("Book Vault", AddressOf ConvertBookVault),
        Section("Historical Index", AddressOf RunHistoricalIndex)}

    ''' <summary>
    ''' Builds the conversion window, which pairs each section name with a routine that takes the
    ''' source ODBC and destination SQL connections. The constructor adds one check box per section
    ''' in list order, and Convert maps each checked box back to its routine by its index in the
    ''' panel, so boxes and list must stay aligned. Convert opens both connections once and shares
    ''' them across all checked sections, and no new section starts once the cancel box is checked.
    ''' RunSection wraps each routine so that a failure is logged and the next section still runs.
    ''' </summary>
    Private Shared Function Section(ByVal name As String, ByVal convert As Action(Of OdbcConnection, SqlConnection)) As KeyValuePair(Of String, Action(Of OdbcConnection, SqlConnection))
        Return New KeyValuePair(Of String, Action(Of OdbcConnection, SqlConnection))(name, convert)
    End Function

    Public Sub New()
        InitializeComponent()
        For Each s In sections
            ' These are added in list order with nothing else in the panel, so a box's index in
            ' pnlSections.Controls equals its section's index in sections.
            pnlSections.Controls.Add(New CheckBox With {.Text = s.Key, .AutoSize = True})
        Next
    End Sub

    ''' <summary>Historical Index alone reads an Access table, through the OleDb connection string.</summary>
    Private Sub RunHistoricalIndex(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        ' This is opened and disposed for each run, so the OleDb connection exists only while
        ' Historical Index runs. conSrc is not used here.
        Using conIndex As New OleDbConnection(txtHistoricalIndex.Text)
            conIndex.Open()
            ConvertHistoricalIndex(conIndex, conDest)
        End Using
    End Sub

    Public Sub WriteLogEntry(ByVal text As String)
        lstLog.Items.Add(Now.ToString("HH:mm:ss") & "  " & text)
        ' Scrolls so the newest entry is the top visible row.
        lstLog.TopIndex = lstLog.Items.Count - 1
    End Sub

    Private Sub btnConvert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConvert.Click
        ' Clears a cancel left over from an earlier run, which would otherwise stop every section
        ' from starting.
        CheckBoxCancel.Checked = False
        ' Disabled so that a second click cannot start another run during this one. Finally
        ' re-enables it even after a failure.
        btnConvert.Enabled = False
        ' Set before any section runs, so DBUtil points at the same destination as conDest.
        ConversionStorage.DBUtil.ConnectionString = txtDestination.Text
        Try
            Using conSrc As New OdbcConnection(txtSource.Text), conDest As New SqlConnection(txtDestination.Text)
                conSrc.Open()
                conDest.Open()
                For Each box As CheckBox In pnlSections.Controls
                    ' A cancel checked during a section stops the sections after it. The section
                    ' already running is not interrupted here.
                    If box.Checked And Not CheckBoxCancel.Checked Then
                        ' For example, the third box, Mailback, has index 2 and runs
                        ' sections(2).Value, which is ConvertMailback.
                        RunSection(box.Text, sections(pnlSections.Controls.IndexOf(box)).Value, conSrc, conDest)
                    End If
                Next
            End Using
        Catch ex As Exception
            WriteLogEntry("Could not open the connections: " & ex.Message)
        Finally
            btnConvert.Enabled = True
        End Try
    End Sub

    Private Sub RunSection(ByVal name As String, ByVal convert As Action(Of OdbcConnection, SqlConnection), ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        WriteLogEntry(name & " started")
        Try
            ' Exceptions are caught per section, so the shared connections stay open and the
            ' remaining checked sections still run.
            convert(conSrc, conDest)
            WriteLogEntry(name & " finished")
        Catch ex As Exception
            WriteLogEntry(name & " stopped: " & ex.Message)
        End Try
    End Sub

End Class
