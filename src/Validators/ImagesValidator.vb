''' <summary>
''' Collects one page image of a document and builds its Images row; no row without a file name.
''' One instance serves every page, so each Validate builds a new row.
''' </summary>
Public Class ImagesValidator

    Private docID As Integer
    Private fileName As String
    Private relativePath As String
    Private pageNumber As Integer

    Public Sub setDocID(ByVal value As Integer)
        docID = value
    End Sub

    Public Sub setFileName(ByVal value As String)
        fileName = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setRelativePath(ByVal value As String)
        relativePath = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setPageNumber(ByVal value As Integer)
        pageNumber = value
    End Sub

    ''' <summary>Returns a new Image holding the values set, or Nothing when there is no file name.</summary>
    Public Function Validate() As ConversionStorage.Domain.Image
        If String.IsNullOrEmpty(fileName) Then Return Nothing
        Return New ConversionStorage.Domain.Image With {.DocID = docID, .FileName = fileName, .RelativePath = relativePath,
            .PageNumber = pageNumber}
    End Function

End Class
