''' <summary>
''' Collects one Book Vault folder level and builds its BookVault row; no row without a name.
''' One instance serves every level of a path, so each Validate builds a new row.
''' </summary>
Public Class BookVaultValidator

    Private name As String
    Private parentID As Integer

    Public Sub setName(ByVal value As String)
        name = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setParentID(ByVal value As Integer)
        parentID = value
    End Sub

    ''' <summary>Returns a new BookVaultListing holding the values set, or Nothing when there is no name.</summary>
    Public Function Validate() As ConversionStorage.Domain.BookVaultListing
        If String.IsNullOrEmpty(name) Then Return Nothing
        Return New ConversionStorage.Domain.BookVaultListing With {.Name = name, .ParentID = parentID}
    End Function

End Class
