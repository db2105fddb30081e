Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

''' <summary>
''' One run as a user starts it: the SQL Server stand-in on a new database made from the program's
''' schema, the test's seed rows and resource_path (Folder\resources), the test's export files loaded through the text driver
''' stand-in, and the main window's Convert with the chosen sections checked.
''' </summary>
Public Class Conversion
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "obnelin-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Destination As String
    Public ReadOnly Form As ObneLin.frmMain = ObneLin.My.MyProject.Forms.frmMain
    Private ReadOnly server As Process
    Private Shared ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(ByVal ParamArray seed() As String)
        Directory.CreateDirectory(Path.Combine(Folder, "exports"))
        File.WriteAllLines(Path.Combine(Folder, "seed.sql"), seed.Concat({"INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', '" &
            Path.Combine(Folder, "resources") & "')"}).Select(Function(statement) statement & ";"))
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}"" ""{4}""",
            Path.Combine(bin, "SqlServer.exe"), port, Path.Combine(Folder, "dest.db"), Path.Combine(bin, "Schema.sql"), Path.Combine(Folder, "seed.sql"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
        Destination = "Data Source=127.0.0.1," & port & ";Initial Catalog=Records;User ID=sa;Password=x"
        Form.Show()
    End Sub

    ''' <summary>Writes an export file (header row first) into the exports folder.</summary>
    Public Sub Export(ByVal name As String, ByVal ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(Folder, "exports", name), lines)
    End Sub

    ''' <summary>Loads the exports, runs the sections through the main window and returns its log.</summary>
    Public Function Run(ByVal ParamArray sections() As String) As String()
        Dim source As String = Path.Combine(Folder, "source.db")
        Process.Start(New ProcessStartInfo("sh", String.Format("""{0}"" ""{1}"" ""{2}""", Path.Combine(bin, "load.sh"), Path.Combine(Folder, "exports"), source)) With {.UseShellExecute = False}).WaitForExit()
        Form.txtSource.Text = "Driver=SQLite3;Database=" & source
        Form.txtDestination.Text = Destination
        For Each box As CheckBox In Form.pnlSections.Controls
            box.Checked = sections.Contains(box.Text)
        Next
        Form.lstLog.Items.Clear()
        Form.btnConvert.PerformClick()
        Return Form.lstLog.Items.Cast(Of String)().ToArray()
    End Function

    ''' <summary>The destination rows a query returns.</summary>
    Public Function Rows(ByVal sql As String) As DataRow()
        Using adapter As New SqlDataAdapter(sql, Destination)
            Dim table As New DataTable
            adapter.Fill(table)
            Return table.Select()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        server.Kill()
        server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub

End Class
