Imports ConversionStorage

Public Class CleanerTests

    ''' <summary>
    ''' Builds a raw field from only a name, a data type and one value, so each list entry below
    ''' stands for one source field.
    ''' </summary>
    Private Shared Function Field(ByVal name As String, ByVal type As ConvertedDataType, ByVal value As String) As DirtyFieldData
        Return New DirtyFieldData With {.FieldName = name, .DataType = type, .SingleValue = value}
    End Function

    <Fact>
    Public Sub ValuesAreConvertedByTheirDataType()
        ' A single Clean call turns the whole list into one document, and each value is handled by
        ' the data type it carries: the number is trimmed of spaces on both sides.
        Dim cleaned = DocumentTextCleaner.Clean(New List(Of DirtyFieldData) From {
            Field("DocNumber", ConvertedDataType.String, "  20030715000001234 "),
            Field("DocumentDate", ConvertedDataType.Date, "7/15/2003"),
            Field("RecordDate", ConvertedDataType.Date, "7/16/2003 9:15 AM"),
            Field("ReturnDate", ConvertedDataType.Date, "not a date"),
            Field("UserID", ConvertedDataType.Numeric, "12abc"),
            Field("Consideration", ConvertedDataType.Numeric, ""),
            Field("InstrumentCode", ConvertedDataType.Numeric, "WD")})
        Assert.Equal("20030715000001234", cleaned.DocNumber)
        Assert.Equal(New Date(2003, 7, 15), cleaned.DocDate.Value)
        ' A date field keeps its time of day: "7/16/2003 9:15 AM" comes back as 2003-07-16
        ' 09:15:00.
        Assert.Equal(New Date(2003, 7, 16, 9, 15, 0), cleaned.RecordDateTime.Value)
        ' Text that does not parse as a date leaves the field Nothing, not a default date.
        Assert.Null(cleaned.ReturnDate)
        ' "12abc" still yields 12, because the leading digits are kept.
        Assert.Equal(12, cleaned.UserID)
        ' An empty numeric value becomes 0, whereas an empty date value becomes Nothing.
        Assert.Equal(0D, cleaned.Consideration)

        Dim empty = DocumentTextCleaner.Clean(New List(Of DirtyFieldData) From {Field("DocumentDate", ConvertedDataType.Date, "")})
        Assert.Null(empty.DocDate)
    End Sub

    <Fact>
    Public Sub LicenseFieldsAreRenamedAndRelationshipSetsRelated()
        Dim license = MarriageLicenseTextCleaner.Clean(New List(Of DirtyFieldData) From {
            Field("DocNumber", ConvertedDataType.String, "ML-7 "),
            Field("CeremonyCounty", ConvertedDataType.String, "Dane"),
            Field("HowRelated", ConvertedDataType.String, "Cousin")})
        ' DocNumber is mapped to LicenseNumber and trimmed.
        Assert.Equal("ML-7", license.LicenseNumber)
        Assert.Equal("Dane", license.CeremonyCounty)
        ' A non-empty HowRelated such as "Cousin" sets AreApplicantsRelated, and an empty one
        ' leaves it False.
        Assert.True(license.AreApplicantsRelated)

        Dim unrelated = MarriageLicenseTextCleaner.Clean(New List(Of DirtyFieldData) From {Field("HowRelated", ConvertedDataType.String, "")})
        Assert.False(unrelated.AreApplicantsRelated)
    End Sub

    <Fact>
    Public Sub PartyFieldsAreRenamed()
        ' Source names are mapped to the party's own names: ResidenceCounty to County, EndReason
        ' to PreviousEndReason (trimmed), PreviousLastName to PrevLastName and FelonyLocation to
        ' FelonlyLocation.
        Dim party = MarriagePartyTextCleaner.Clean(New List(Of DirtyFieldData) From {
            Field("Type", ConvertedDataType.Numeric, "2"),
            Field("ResidenceCounty", ConvertedDataType.String, "Dane"),
            Field("EndReason", ConvertedDataType.String, "Death "),
            Field("PreviousLastName", ConvertedDataType.String, "Smith"),
            Field("FelonyLocation", ConvertedDataType.String, "WI"),
            Field("MarriageCount", ConvertedDataType.Numeric, "3")})
        Assert.Equal(2, party.PartyType)
        Assert.Equal("Dane", party.County)
        Assert.Equal("Death", party.PreviousEndReason)
        Assert.Equal("Smith", party.PrevLastName)
        Assert.Equal("WI", party.FelonlyLocation)
        Assert.Equal(3, party.MarriageCount)
    End Sub

End Class
