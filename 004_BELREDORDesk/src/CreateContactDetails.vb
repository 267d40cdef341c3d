''' <summary>
''' Carries a type tag and the contact fields (name, email, tag, phone, company, address, country,
''' website, contact id) as plain strings.
''' </summary>
Public Class CreateContactDetails
    Public Property type As String
    Public Property cname As String
    Public Property cemail As String
    Public Property tag As String
    Public Property phone As String
    Public Property company As String
    Public Property address As String
    Public Property country As String
    Public Property website As String
    Public Property contactid As String


End Class
