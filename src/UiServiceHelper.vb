''' <summary>
''' Keeps the main window responsive during a conversion.
''' </summary>
Public Class UiServiceHelper

    ''' <summary>
    ''' Pumps pending window messages, so the Cancel box is seen.
    ''' </summary>
    Public Shared Sub Render()
        Application.DoEvents()
    End Sub

End Class
