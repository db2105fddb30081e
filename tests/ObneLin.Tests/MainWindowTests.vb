Imports System.Windows.Forms

Public Class MainWindowTests

    <Fact>
    Public Sub MainWindowOffersEverySectionInRunOrder()
        ' Uses the project's default frmMain instance and shows it so its controls are created.
        Dim form = ObneLin.My.MyProject.Forms.frmMain
        form.Show()
        ' The check boxes are read in panel control order, which the test expects to match the run
        ' order.
        Dim sections = form.pnlSections.Controls.OfType(Of CheckBox)().Select(Function(box) box.Text).ToArray()
        Assert.Equal({"Instruments", "Real Property documents", "Mailback", "Document parties", "Document legals", "Images",
                      "Births", "Deaths", "Brands", "Brand parties", "Brand legals", "Marriage licenses",
                      "Commissioners' minutes", "Military discharges", "Customers", "Subdivisions", "Book Vault",
                      "Historical Index"}, sections)
        form.Close()
    End Sub

    <Fact>
    Public Sub ConvertWithAnUnreachableDestinationLogsTheErrorAndKeepsTheWindow()
        Dim form = ObneLin.My.MyProject.Forms.frmMain
        form.Show()
        form.txtSource.Text = "Driver=SQLite3;Database=" & IO.Path.GetTempFileName()
        ' Port 1 on the local host with a two-second timeout, so opening the destination fails
        ' quickly.
        form.txtDestination.Text = "Data Source=127.0.0.1,1;Initial Catalog=x;User ID=sa;Password=x;Connect Timeout=2"
        form.pnlSections.Controls.OfType(Of CheckBox)().First().Checked = True
        form.btnConvert.PerformClick()
        Assert.Contains(form.lstLog.Items.Cast(Of String)(), Function(line) line.Contains("Could not open the connections"))
        ' And evaluates both sides: the window must stay open and the Convert button must be
        ' enabled after the failure.
        Assert.True(form.Visible And form.btnConvert.Enabled)
        form.Close()
    End Sub

End Class
