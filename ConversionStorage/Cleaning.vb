' The text cleaners: each takes the dirty fields that a conversion read, converts every value by
' its DataType and hands the values back as one typed object. A field that the cleaned object does
' not carry is dropped.

Public Enum ConvertedDataType
    [String]
    Numeric
    [Date]
End Enum

''' <summary>
''' One source value as text, with the name the cleaner knows it by and the type it becomes.
''' </summary>
Public Class DirtyFieldData
    Public Property FieldName As String
    Public Property DataType As ConvertedDataType
    Public Property SingleValue As String
End Class

Public Class CleanedUpDocument
    Public Property DocNumber As String
    Public Property DocDate As Date?
    Public Property RecordDateTime As Date?
    Public Property ReturnTo As String
    Public Property ReturnAdd1 As String
    Public Property ReturnAdd2 As String
    Public Property ReturnCity As String
    Public Property ReturnZip As String
    Public Property UserID As Integer
    Public Property Consideration As Decimal
    Public Property Notes As String
    Public Property ReturnDate As Date?
End Class

Public Class CleanedUpParty
    Public Property PartyName As String
    Public Property PartyType As Integer
    Public Property SortOrder As Integer
End Class

Public Class CleanedUpMarriageLicense
    Public Property LicenseNumber As String
    Public Property ApplicationDate As Date?
    Public Property MarriageDate As Date?
    Public Property RecordedDate As Date?
    Public Property CeremonyType As String
    Public Property AreApplicantsRelated As Boolean
    Public Property HowRelated As String
    Public Property IssuedByCounty As String
    Public Property CeremonyCounty As String
    Public Property CeremonyCity As String
    Public Property CeremonyState As String
    Public Property ResidenceStreet As String
    Public Property ResidenceCity As String
    Public Property ResidenceState As String
    Public Property ResidenceZip As String
End Class

Public Class CleanedUpMarriageParty
    Public Property PartyType As Integer
    Public Property County As String
    Public Property BirthPlace As String
    Public Property Race As String
    Public Property MarriageCount As Integer
    Public Property DateEnded As Date?
    Public Property PreviousEndReason As String
    Public Property PreviousMarriageLocation As String
    Public Property PrevLastName As String
    Public Property PrevFirstName As String
    Public Property PrevMiddleName As String
    Public Property AltLastName As String
    Public Property AltFirstName As String
    Public Property AltMiddleName As String
    Public Property HasFelonyConviction As String
    Public Property FelonlyLocation As String
End Class

Public Class DocumentTextCleaner
    Public Shared Function Clean(ByVal fields As List(Of DirtyFieldData)) As CleanedUpDocument
        Return CleanFields(Of CleanedUpDocument)(fields, "DocumentDate", "DocDate", "RecordDate", "RecordDateTime")
    End Function
End Class

Public Class PartyTextCleaner
    Public Shared Function Clean(ByVal fields As List(Of DirtyFieldData)) As CleanedUpParty
        Return CleanFields(Of CleanedUpParty)(fields)
    End Function
End Class

Public Class MarriageLicenseTextCleaner
    ''' <summary>
    ''' The applicants count as related when a relationship is given; the conversion blanks
    ''' "NONE" before it gets here.
    ''' </summary>
    Public Shared Function Clean(ByVal fields As List(Of DirtyFieldData)) As CleanedUpMarriageLicense
        Dim license = CleanFields(Of CleanedUpMarriageLicense)(fields, "DocNumber", "LicenseNumber")
        license.AreApplicantsRelated = Not String.IsNullOrEmpty(license.HowRelated)
        Return license
    End Function
End Class

Public Class MarriagePartyTextCleaner
    Public Shared Function Clean(ByVal fields As List(Of DirtyFieldData)) As CleanedUpMarriageParty
        Return CleanFields(Of CleanedUpMarriageParty)(fields, "Type", "PartyType", "ResidenceCounty", "County",
            "EndReason", "PreviousEndReason", "PreviousLastName", "PrevLastName", "PreviousFirstName", "PrevFirstName",
            "PreviousMiddleName", "PrevMiddleName", "FelonyLocation", "FelonlyLocation")
    End Function
End Class

Friend Module Cleaning

    ''' <summary>
    ''' The name that a field or property goes by in the target, from pairs of (name, new name).
    ''' </summary>
    Friend Function Renamed(ByVal name As String, ByVal renames() As String) As String
        Dim i As Integer = Array.IndexOf(renames, name)
        If i >= 0 AndAlso i Mod 2 = 0 Then Return renames(i + 1)
        Return name
    End Function

    ''' <summary>
    ''' Text is trimmed, numbers go through Val, and dates are parsed, an empty or invalid date
    ''' giving Nothing.
    ''' </summary>
    Friend Function CleanValue(ByVal field As DirtyFieldData) As Object
        Dim text As String = Trim(field.SingleValue & "")
        Select Case field.DataType
            Case ConvertedDataType.Numeric
                Return Val(text)
            Case ConvertedDataType.Date
                If IsDate(text) Then Return CDate(text)
                Return Nothing
            Case Else
                Return text
        End Select
    End Function

    Friend Function CleanFields(Of T As New)(ByVal fields As List(Of DirtyFieldData), ByVal ParamArray renames() As String) As T
        Dim cleaned As New T
        For Each field In fields
            Dim prop = GetType(T).GetProperty(Renamed(field.FieldName, renames))
            If prop Is Nothing Then Continue For
            Dim value As Object = CleanValue(field)
            If value IsNot Nothing AndAlso Not prop.PropertyType.IsGenericType Then value = Convert.ChangeType(value, prop.PropertyType)
            prop.SetValue(cleaned, value, Nothing)
        Next
        Return cleaned
    End Function

End Module
