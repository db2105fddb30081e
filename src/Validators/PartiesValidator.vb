''' <summary>
''' Collects one party of a document and builds its Party row; no row without a name.
''' </summary>
Public Class PartiesValidator

    Public Enum PartyType
        Grantor = 1
        Grantee = 2
    End Enum

    Private docID As Integer
    Private partyName As String
    Private partyTypeValue As Integer
    Private sortOrder As Integer

    Public Sub setPartyName(ByVal value As String, ByVal logChanges As Boolean, ByVal logs As List(Of ConversionLog), ByVal log As ConversionLog)
        partyName = CutToColumn(value, TEXT_LENGTH, "PartyName", logChanges, logs, log)
    End Sub

    Public Sub setSortOrder(ByVal value As Integer)
        sortOrder = value
    End Sub

    ''' <summary>
    ''' Takes a PartyType, or its number as text (GrantorPartyType, GranteePartyType).
    ''' </summary>
    Public Sub setPartyType(ByVal value As Integer)
        partyTypeValue = value
    End Sub

    Public Sub setDocID(ByVal value As Integer)
        docID = value
    End Sub

    ''' <summary>Returns a new Party holding the values set, or Nothing when there is no name.</summary>
    Public Function Validate() As ConversionStorage.Domain.Party
        If String.IsNullOrEmpty(partyName) Then Return Nothing
        Return New ConversionStorage.Domain.Party With {.DocumentID = docID, .PartyName = partyName,
            .PartyType = partyTypeValue, .SortOrder = sortOrder}
    End Function

End Class
