''' <summary>
''' Collects one Book Vault image and builds its BookVaultImages row.
''' </summary>
Public Class BookVaultImageValidator

    Private bookVaultListingID As Integer
    Private fileName As String
    Private relativePath As String
    Private pageNumber As Integer

    Public Sub setBookVaultListingID(ByVal value As Integer)
        bookVaultListingID = value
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

    ''' <summary>Returns a new BookVaultImage holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.BookVaultImage
        Return New ConversionStorage.Domain.BookVaultImage With {.BookVaultListingID = bookVaultListingID, .FileName = fileName,
            .RelativePath = relativePath, .PageNumber = pageNumber}
    End Function

End Class
