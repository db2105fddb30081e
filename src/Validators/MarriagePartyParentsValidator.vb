''' <summary>
''' Collects the mother or father of a marriage party and builds its MarriagePartyParents row.
''' </summary>
Public Class MarriagePartyParentsValidator

    ''' <summary>
    ''' Mother and Father take the default numbers 0 and 1. A fresh validator's parentType of 0
    ''' therefore already reads as Mother, and a father's row needs setType(Type.Father).
    ''' </summary>
    Public Enum Type
        Mother
        Father
    End Enum

    ''' <summary>
    ''' A plain Integer, so an unset party ID goes into the row as 0. The license IDs in the other
    ''' validators are Integer? and go in as Nothing instead.
    ''' </summary>
    Private partyID As Integer
    Private parentType As Integer
    Private fullName As String
    Private firstName As String
    Private middleName As String
    Private lastName As String
    Private maidenName As String
    Private pob As String
    Private location As String
    Private address As String
    Private city As String
    Private state As String
    Private zip As String

    Public Sub setPartyID(ByVal value As Integer)
        partyID = value
    End Sub

    Public Sub setType(ByVal value As Type)
        parentType = value
    End Sub

    ''' <summary>
    ''' The full name and its separate parts are stored side by side. Nothing here builds one from
    ''' the others, so each is cut to 100 characters on its own.
    ''' </summary>
    Public Sub setFullName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        fullName = CutToColumn(value, TEXT_LENGTH, "FullName", logChanges, logs, log)
    End Sub

    Public Sub setFirstName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        firstName = CutToColumn(value, TEXT_LENGTH, "FirstName", logChanges, logs, log)
    End Sub

    Public Sub setMiddleName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        middleName = CutToColumn(value, TEXT_LENGTH, "MiddleName", logChanges, logs, log)
    End Sub

    Public Sub setLastName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        lastName = CutToColumn(value, TEXT_LENGTH, "LastName", logChanges, logs, log)
    End Sub

    Public Sub setMaidenName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        maidenName = CutToColumn(value, TEXT_LENGTH, "MaidenName", logChanges, logs, log)
    End Sub

    ''' <summary>The place of birth, kept as text.</summary>
    Public Sub setPOB(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' Passes True where other setters pass logChanges, so a place of birth longer than 100
        ' characters is always logged. A 120-character value keeps its first 100 and logs "POB is
        ' longer than 100 characters".
        pob = CutToColumn(value, TEXT_LENGTH, "POB", True, logs, log)
    End Sub

    Public Sub setLocation(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        location = CutToColumn(value, TEXT_LENGTH, "Location", logChanges, logs, log)
    End Sub

    Public Sub setAddress(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        address = CutToColumn(value, TEXT_LENGTH, "Address", logChanges, logs, log)
    End Sub

    Public Sub setCity(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        city = CutToColumn(value, TEXT_LENGTH, "City", logChanges, logs, log)
    End Sub

    ''' <summary>The state, kept as text.</summary>
    Public Sub setState(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' Stored as text cut to 100 characters, with no lookup.
        state = CutToColumn(value, TEXT_LENGTH, "State", logChanges, logs, log)
    End Sub

    Public Sub setZip(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        ' Cut to BOOK_PAGE_ZIP_LENGTH (20) characters, with the same logging rule as the other
        ' text fields.
        zip = CutToColumn(value, BOOK_PAGE_ZIP_LENGTH, "Zip", logChanges, logs, log)
    End Sub

    ''' <summary>Returns a new MarriagePartyParent holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.MarriagePartyParent
        ' Always returns a new row, even when no name is set; this Validate does not screen out an
        ' empty name.
        Return New ConversionStorage.Domain.MarriagePartyParent With {.PartyID = partyID, .Type = parentType, .FullName = fullName,
            .FirstName = firstName, .MiddleName = middleName, .LastName = lastName, .MaidenName = maidenName, .POB = pob,
            .Location = location, .Address = address, .City = city, .State = state, .Zip = zip}
    End Function

End Class
