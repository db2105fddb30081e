''' <summary>
''' Collects one legal description of a document and builds its Legal row.
''' </summary>
Public Class LegalsValidator

    Private docID As Integer
    Private notes As String
    Private legalSort As Integer

    Public Sub setDocID(ByVal value As Integer)
        docID = value
    End Sub

    Public Sub setNotes(ByVal value As String)
        notes = value
    End Sub

    Public Sub setLegalSort(ByVal value As Integer)
        legalSort = value
    End Sub

    ''' <summary>Returns a new Legal holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.Legal
        Return New ConversionStorage.Domain.Legal With {.DocID = docID, .Notes = notes, .LegalSort = legalSort}
    End Function

End Class
