''' <summary>
''' Collects one subdivision and builds its Subdivisions row. No logs are passed, so a text too
''' long for its column is cut without an entry.
''' </summary>
Public Class SubdivisionsValidator

    Private subdivisionName As String
    Private subdivisionCode As String

    Public Sub setSubdivisionName(ByVal value As String)
        subdivisionName = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setSubdivisionCode(ByVal value As String)
        subdivisionCode = CutToColumn(value, TEXT_LENGTH)
    End Sub

    ''' <summary>Returns a new Subdivision holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.Subdivision
        Return New ConversionStorage.Domain.Subdivision With {.SubdivisionName = subdivisionName, .SubdivisionCode = subdivisionCode}
    End Function

End Class
