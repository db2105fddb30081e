''' <summary>
''' Collects one Historical Index image and builds its HistoricalIndexImages row.
''' </summary>
Public Class HistoricalIndexImageValidator

    ''' <summary>
    ''' indexListingID is stored as given, with no check, and is 0 when never set.
    ''' </summary>
    Private indexListingID As Integer
    Private fileName As String
    Private relativePath As String
    Private pageNumber As Integer

    Public Sub setIndexListingID(ByVal value As Integer)
        indexListingID = value
    End Sub

    Public Sub setFileName(ByVal value As String)
        ' File name and relative path are cut to TEXT_LENGTH with no field name or logs passed.
        fileName = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setRelativePath(ByVal value As String)
        relativePath = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setPageNumber(ByVal value As Integer)
        pageNumber = value
    End Sub

    ''' <summary>Returns a new HistoricalIndexImage holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.HistoricalIndexImage
        ' Unlike ImagesValidator, this Validate returns a row even when no file name was set.
        Return New ConversionStorage.Domain.HistoricalIndexImage With {.IndexListingID = indexListingID, .FileName = fileName,
            .RelativePath = relativePath, .PageNumber = pageNumber}
    End Function

End Class
