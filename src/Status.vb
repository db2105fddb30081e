''' <summary>
''' Shows a conversion's progress on the main window (pbStatus and lblStatus) and pumps messages,
''' so the Cancel box is seen while a section runs.
''' </summary>
Public Class Status

    Private count As Integer = 0

    ''' <summary>
    ''' Starts the progress bar over for total rows.
    ''' </summary>
    Public Sub New(ByVal total As Integer)
        frmMain.pbStatus.Minimum = 0
        frmMain.pbStatus.Value = 0
        frmMain.pbStatus.Maximum = Math.Max(total, 1)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Counts one row done.
    ''' </summary>
    Public Sub incrementCount()
        count += 1
        frmMain.pbStatus.Value = Math.Min(count, frmMain.pbStatus.Maximum)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Shows the progress text. Callers pass False.
    ''' </summary>
    Public Sub UpdateStatus(ByVal text As String, ByVal isFinal As Boolean)
        frmMain.lblStatus.Text = text
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Shows a message that ends the run, such as "Cancelled". Callers pass True.
    ''' </summary>
    Public Sub UpdateMessage(ByVal text As String, ByVal isFinal As Boolean)
        frmMain.lblStatus.Text = text
        Application.DoEvents()
    End Sub

End Class
