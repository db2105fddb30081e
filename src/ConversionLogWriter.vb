''' <summary>
''' Writes conversion log entries: adds one to a row's list, or stores an exception at once.
''' </summary>
Public Class ConversionLogWriter

    Private ReadOnly section As GlobalMethods.ConversionSections

    Public Sub New(ByVal section As GlobalMethods.ConversionSections)
        Me.section = section
    End Sub

    ''' <summary>
    ''' Adds to logs an entry for the named field, with the template's DocID, DocNumber and section.
    ''' The type is stored as given.
    ''' </summary>
    Public Shared Sub logErrorMessages(ByVal fieldName As String, ByVal type As String, ByVal exception As String, ByVal comment As String, ByVal originalValue As String, ByVal newValue As String, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        logs.Add(New ConversionLog With {.DocID = log.DocID, .DocNumber = log.DocNumber, .OriginalValue = originalValue,
                 .NewValue = newValue, .Exception = exception, .InnerException = String.Empty, .Comment = fieldName & ": " & comment,
                 .ConversionSection = log.ConversionSection, .Type = type})
    End Sub

    ''' <summary>
    ''' Stores an exception's log entry at once.
    ''' </summary>
    Public Shared Sub LogException(ByVal docID As Integer, ByVal docNumber As String, ByVal section As GlobalMethods.ConversionSections, ByVal comment As String, ByVal ex As Exception, ByVal type As GlobalMethods.EventType)
        GlobalMethods.WriteConversionLog(docID, docNumber, String.Empty, String.Empty, ex.Message,
                                         If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                                         comment, section.ToString(), type.ToString())
    End Sub

End Class
