''' <summary>
''' Collects one customer and builds its Customers row. No logs are passed, so a text too long
''' for its column is cut without an entry.
''' </summary>
Public Class CustomersValidator

    ''' <summary>
    ''' Every text setter calls CutToColumn with only a value and a length, so no field name or
    ''' template reaches it.
    ''' </summary>
    Private custName As String
    Private address1 As String
    Private address2 As String
    Private city As String
    Private state As String
    Private zip As String
    Private phone As String
    Private fax As String
    Private eMail As String
    Private contact As String
    ''' <summary>
    ''' credit and debit are stored exactly as given; either one left unset is False, the Boolean
    ''' default.
    ''' </summary>
    Private credit As Boolean
    Private debit As Boolean
    Private externalID As String

    Public Sub setName(ByVal value As String)
        custName = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setAddress1(ByVal value As String)
        address1 = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setAddress2(ByVal value As String)
        address2 = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setCity(ByVal value As String)
        city = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setState(ByVal value As String)
        state = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setZip(ByVal value As String)
        ' The zip alone uses BOOK_PAGE_ZIP_LENGTH instead of TEXT_LENGTH. DocumentsValidator uses
        ' the same limit for the return zip, book, volume and page.
        zip = CutToColumn(value, BOOK_PAGE_ZIP_LENGTH)
    End Sub

    Public Sub setPhone(ByVal value As String)
        phone = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setFax(ByVal value As String)
        fax = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setEMail(ByVal value As String)
        eMail = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setContact(ByVal value As String)
        contact = CutToColumn(value, TEXT_LENGTH)
    End Sub

    Public Sub setCredit(ByVal value As Boolean)
        credit = value
    End Sub

    Public Sub setDebit(ByVal value As Boolean)
        debit = value
    End Sub

    Public Sub setExternalID(ByVal value As String)
        externalID = CutToColumn(value, TEXT_LENGTH)
    End Sub

    ''' <summary>Returns a new Customer holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.Customer
        ' The fields are copied without checks. A text field whose setter was never called is
        ' still Nothing, because only the setters assign these fields.
        Return New ConversionStorage.Domain.Customer With {.CustName = custName, .Address1 = address1, .Address2 = address2,
            .City = city, .State = state, .Zip = zip, .Phone = phone, .Fax = fax, .EMail = eMail, .Contact = contact,
            .Credit = credit, .Debit = debit, .ExternalID = externalID}
    End Function

End Class
