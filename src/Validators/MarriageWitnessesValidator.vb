''' <summary>
''' Collects one witness or the officiant of a marriage license and builds its MarriageWitnesses
''' row; no row without a name.
''' </summary>
Public Class MarriageWitnessesValidator

    ''' <summary>
    ''' None is 0 and Officient is 1. A witnessType that is never set stays 0 and so reads as None.
    ''' </summary>
    Public Enum Type
        None
        Officient
    End Enum

    ''' <summary>
    ''' Nothing until setLicenseID is called, and passed to the row unchanged.
    ''' </summary>
    Private licenseID As Integer?
    Private witnessType As Integer
    Private fullName As String
    Private street As String
    Private city As String
    Private state As String
    Private zip As String
    Private title As String

    Public Sub setLicenseID(ByVal value As Integer?)
        licenseID = value
    End Sub

    Public Sub setWitnessType(ByVal value As Type)
        witnessType = value
    End Sub

    Public Sub setFullName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        fullName = CutToColumn(value, TEXT_LENGTH, "FullName", logChanges, logs, log)
    End Sub

    Public Sub setStreet(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        street = CutToColumn(value, TEXT_LENGTH, "Street", logChanges, logs, log)
    End Sub

    Public Sub setCity(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        city = CutToColumn(value, TEXT_LENGTH, "City", logChanges, logs, log)
    End Sub

    Public Sub setState(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        state = CutToColumn(value, TEXT_LENGTH, "State", logChanges, logs, log)
    End Sub

    Public Sub setZip(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        zip = CutToColumn(value, BOOK_PAGE_ZIP_LENGTH, "Zip", logChanges, logs, log)
    End Sub

    Public Sub setTitle(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        title = CutToColumn(value, TEXT_LENGTH, "Title", logChanges, logs, log)
    End Sub

    ''' <summary>Returns a new MarriageWitness holding the values set, or Nothing when there is no name.</summary>
    Public Function Validate() As ConversionStorage.Domain.MarriageWitness
        ' fullName is Nothing if setFullName was never called, and empty if an empty text was
        ' given, because CutToColumn returns both unchanged; in either case no row is built. A
        ' name made only of spaces is not empty, so it does yield a row. Callers must handle a
        ' Nothing result.
        If String.IsNullOrEmpty(fullName) Then Return Nothing
        ' Only the name decides whether a row is built, so every other field may still be Nothing
        ' or 0 here.
        Return New ConversionStorage.Domain.MarriageWitness With {.LicenseID = licenseID, .WitnessType = witnessType,
            .FullName = fullName, .Street = street, .City = city, .State = state, .Zip = zip, .Title = title}
    End Function

End Class
