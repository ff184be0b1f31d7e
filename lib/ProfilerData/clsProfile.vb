''' <summary>
''' One DVD element of the export, with its cast and crew; dividers are left out.
''' </summary>
Public Class clsProfile
    Public ID As String
    Public CollectionNumber As Integer
    Public Title As String
    Public ProductionYear As String
    Public Actors As New List(Of clsActor)
    Public Credits As New List(Of clsCredit)

    Public Sub New(DVD As XElement)
        ID = DVD.Element("ID")?.Value
        Integer.TryParse(DVD.Element("CollectionNumber")?.Value, CollectionNumber)
        Title = DVD.Element("Title")?.Value
        ProductionYear = DVD.Element("ProductionYear")?.Value
        For Each Person As XElement In DVD.Elements("Actors").Elements("Actor")
            Actors.Add(New clsActor With {.FullName = FullName(Person), .BirthYear = BirthYear(Person), .Role = Person.@Role})
        Next
        For Each Person As XElement In DVD.Elements("Credits").Elements("Credit")
            Credits.Add(New clsCredit With {.FullName = FullName(Person), .BirthYear = BirthYear(Person), .CreditSubtype = Person.@CreditSubtype})
        Next
    End Sub

    ''' <summary>
    ''' First, middle and last name joined by single spaces, empty parts left out.
    ''' </summary>
    Private Shared Function FullName(Person As XElement) As String
        Dim Parts() As String = {Person.@FirstName, Person.@MiddleName, Person.@LastName}
        Return String.Join(" ", Parts.Where(Function(s) Not String.IsNullOrEmpty(s)))
    End Function

    ''' <summary>
    ''' The attribute's text, "0" when the person has no birth year.
    ''' </summary>
    Private Shared Function BirthYear(Person As XElement) As String
        If String.IsNullOrEmpty(Person.@BirthYear) Then Return "0"
        Return Person.@BirthYear
    End Function
End Class

Public Class clsActor
    Public FullName As String
    Public BirthYear As String
    Public Role As String
End Class

Public Class clsCredit
    Public FullName As String
    Public BirthYear As String
    Public CreditSubtype As String
End Class
