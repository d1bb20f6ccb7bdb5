Imports System.Data.SqlClient

''' <summary>
''' The lookups that the conversions share. Each runs through the destination connection passed in
''' and gives 0 (or no date) where nothing matches.
''' </summary>
Public Module modConversion

    ''' <summary>
    ''' Doubles single quotes, so that the text can stand inside a quoted SQL literal.
    ''' </summary>
    Public Function SqlSafe(ByVal sText As String) As String
        Return (sText & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' The first column of the first row of a query, its parameters given as name, value pairs.
    ''' </summary>
    Private Function Lookup(ByVal conDest As SqlConnection, ByVal sSQL As String, ByVal ParamArray parameters() As Object) As Object
        Dim cmd As New SqlCommand(sSQL, conDest)
        For i As Integer = 0 To parameters.Length - 1 Step 2
            cmd.Parameters.AddWithValue(parameters(i), parameters(i + 1))
        Next
        Lookup = cmd.ExecuteScalar()
        cmd.Dispose()
    End Function

    Public Function GetDocID(ByVal conDest As SqlConnection, ByVal sDocNumber As String) As Integer
        Return Val(Lookup(conDest, "SELECT DocumentID FROM Documents WHERE DocNumber = @DocNumber", "@DocNumber", sDocNumber) & "")
    End Function

    Public Function GetDocID(ByVal conDest As SqlConnection, ByVal sDocNumber As String, ByVal iDepartmentID As Integer) As Integer
        Return Val(Lookup(conDest, "SELECT DocumentID FROM Documents WHERE DocNumber = @DocNumber AND DepartmentID = @DepartmentID",
                          "@DocNumber", sDocNumber, "@DepartmentID", iDepartmentID) & "")
    End Function

    ''' <summary>
    ''' The document of that number recorded on that day, whatever the time of its recording.
    ''' </summary>
    Public Function GetDocID(ByVal conDest As SqlConnection, ByVal sDocNumber As String, ByVal dtRecordDate As Date) As Integer
        Return Val(Lookup(conDest, "SELECT DocumentID FROM Documents WHERE DocNumber = @DocNumber AND RecordDateTime >= @From AND RecordDateTime < @To",
                          "@DocNumber", sDocNumber, "@From", dtRecordDate.Date, "@To", dtRecordDate.Date.AddDays(1)) & "")
    End Function

    Public Function GetRecordDate(ByVal conDest As SqlConnection, ByVal iDocID As Integer) As Date
        Dim oDate As Object = Lookup(conDest, "SELECT RecordDateTime FROM Documents WHERE DocumentID = @DocumentID", "@DocumentID", iDocID)
        If IsDate(oDate) Then Return oDate
        Return Nothing
    End Function

    Public Function GetDepartmentID(ByVal conDest As SqlConnection, ByVal sName As String) As Integer
        Return Val(Lookup(conDest, "SELECT DepartmentID FROM Departments WHERE DepartmentName = @Name", "@Name", sName) & "")
    End Function

    ''' <summary>
    ''' An instrument is found by its code or by its name: the IMAGE ONLY instrument that the image
    ''' conversions make is stored with the code IMAGE and asked for by its name.
    ''' </summary>
    Public Function GetInstIDByCode(ByVal conDest As SqlConnection, ByVal sCode As String) As Integer
        Return Val(Lookup(conDest, "SELECT InstrumentID FROM Instruments WHERE Code = @Code OR Name = @Code", "@Code", sCode) & "")
    End Function

    Public Function GetUserID(ByVal conDest As SqlConnection, ByVal sUserName As String) As Integer
        Return Val(Lookup(conDest, "SELECT UserID FROM Users WHERE UserName = @UserName", "@UserName", sUserName) & "")
    End Function

    Public Function GetReceiptCount(ByVal conDest As SqlConnection) As Integer
        Return Val(Lookup(conDest, "SELECT COUNT(*) FROM Receipts") & "")
    End Function

    ''' <summary>
    ''' The grantee (PartyType 2) of the document at that sort order.
    ''' </summary>
    Public Function GetPartyID(ByVal conDest As SqlConnection, ByVal iDocID As Integer, ByVal iSortOrder As Integer) As Integer
        Return Val(Lookup(conDest, "SELECT PartyID FROM Parties WHERE DocumentID = @DocumentID AND PartyType = 2 AND SortOrder = @SortOrder",
                          "@DocumentID", iDocID, "@SortOrder", iSortOrder) & "")
    End Function

    Public Function GetCityID(ByVal conDest As SqlConnection, ByVal sCityName As String) As Integer
        Return Val(Lookup(conDest, "SELECT CityID FROM Cities WHERE CityName = @CityName", "@CityName", sCityName) & "")
    End Function

    Public Function GetRaceID(ByVal conDest As SqlConnection, ByVal sRace As String) As Integer
        Return Val(Lookup(conDest, "SELECT RaceID FROM MarriageRaces WHERE Race = @Race", "@Race", sRace) & "")
    End Function

    Public Function GetEndReasonID(ByVal conDest As SqlConnection, ByVal sReason As String) As Integer
        Return Val(Lookup(conDest, "SELECT EndReasonID FROM MarriageEndReasons WHERE Reason = @Reason", "@Reason", sReason) & "")
    End Function

    ''' <summary>
    ''' A state is found by its two-letter code or by its name.
    ''' </summary>
    Public Function GetStateID(ByVal conDest As SqlConnection, ByVal sState As String) As Integer
        Return Val(Lookup(conDest, "SELECT StateID FROM States WHERE StateCode = @State OR StateName = @State", "@State", sState) & "")
    End Function

    Public Function GetMachineName() As String
        Return Environment.MachineName
    End Function

End Module
