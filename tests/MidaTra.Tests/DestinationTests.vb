Imports System.Data.SqlClient
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports MidaTra.modConversion

''' <summary>
''' The lookups and Store calls that the conversions rest on, against the SQL Server stand-in.
''' </summary>
<Collection("destination")>
Public Class DestinationTests

    ''' <summary>
    ''' Connection string of the empty database that this test instance gets from the shared server.
    ''' </summary>
    Private ReadOnly mDatabase As String
    ''' <summary>
    ''' Open connection that every lookup function in these tests is handed.
    ''' </summary>
    Private ReadOnly mCon As SqlConnection

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts on its own fresh database.
    ''' The Store calls take no connection argument, so the shared Database.ConnectionString is
    ''' pointed at that same database before any of them run.
    ''' </summary>
    Public Sub New(ByVal server As SqlServerStandIn)
        mDatabase = server.NewDatabase()
        Database.ConnectionString = mDatabase
        mCon = New SqlConnection(mDatabase)
        mCon.Open()
    End Sub

    ''' <summary>
    ''' StoreDocument returns no ID, so the new row's ID is read back as the last identity value
    ''' issued for Documents.
    ''' </summary>
    Private Function StoreDocument(ByVal number As String, ByVal departmentID As Integer, ByVal recorded As Date) As Integer
        Documents.StoreDocument(New Document With {.DocNum = number, .DeptID = departmentID, .RecDateTime = recorded, .DateCreated = Now})
        Return SqlServerStandIn.Scalar(mDatabase, "SELECT IDENT_CURRENT('Documents')")
    End Function

    <Fact>
    Public Sub GetDocIDNarrowsByDepartmentOrByRecordDay()
        ' The two documents share a number but differ in department and in recording day, so each
        ' narrowing argument can be told apart.
        Dim first = StoreDocument("20030715000001234", 1, New Date(2003, 7, 15, 9, 15, 0))
        Dim second = StoreDocument("20030715000001234", 2, New Date(2003, 7, 16, 14, 0, 0))
        ' With no narrowing argument, GetDocID returns the first-stored document here.
        Assert.Equal(first, GetDocID(mCon, "20030715000001234"))
        Assert.Equal(second, GetDocID(mCon, "20030715000001234", 2))
        ' A department with no such document gives 0 rather than an error.
        Assert.Equal(0, GetDocID(mCon, "20030715000001234", 3))
        ' The date overload matches by the day of recording: midnight of 2003-07-15 finds the row
        ' recorded at 9:15 that day.
        Assert.Equal(first, GetDocID(mCon, "20030715000001234", New Date(2003, 7, 15)))
        Assert.Equal(second, GetDocID(mCon, "20030715000001234", New Date(2003, 7, 16)))
        Assert.Equal(0, GetDocID(mCon, "20030715000001234", New Date(2003, 7, 17)))
        Assert.Equal(0, GetDocID(mCon, "20030715000009999"))
        Assert.Equal(New Date(2003, 7, 16, 14, 0, 0), GetRecordDate(mCon, second))
        ' An unknown document ID gives Date.MinValue.
        Assert.Equal(Date.MinValue, GetRecordDate(mCon, 99))
    End Sub

    <Fact>
    Public Sub InstrumentsAreFoundByCodeAndImageOnlyByItsName()
        ' The insert that ConvertImagesDay and ConvertImagesGarsatra make once and then reuse.
        SqlServerStandIn.Scalar(mDatabase, "INSERT INTO Instruments ([Name], [Code], [IsDocumentType], [Active], [CanRelease]) VALUES ('IMAGE ONLY', 'IMAGE', 1, 1, 0)")
        Instruments.StoreInstrument(New Instrument With {.Name = "WD", .Code = "WD"})
        ' The IMAGE ONLY row is found by its Name although its Code is IMAGE, while WD is found by
        ' its code. IDs 1 and 2 follow insertion order, and an unknown code gives 0.
        Assert.Equal(1, GetInstIDByCode(mCon, "IMAGE ONLY"))
        Assert.Equal(2, GetInstIDByCode(mCon, "WD"))
        Assert.Equal(0, GetInstIDByCode(mCon, "QCD"))
    End Sub

    <Fact>
    Public Sub StoredRecordsAreReadBackThroughIdentCurrent()
        Assert.Equal(0, GetReceiptCount(mCon))
        ConversionStorage.DataController.Receipt.StoreReceipt(New ConversionStorage.Domain.Receipt With {.ReceiptNumber = "CO000001", .ReceiptDateTime = New Date(2003, 7, 15), .Amount = 18D})
        ConversionStorage.DataController.Receipt.StoreReceipt(New ConversionStorage.Domain.Receipt With {.ReceiptNumber = "CO000002", .ReceiptDateTime = New Date(2003, 7, 15), .Amount = 5.5D})
        Assert.Equal(2, GetReceiptCount(mCon))
        ' Amount reads back with two decimals, so 5.5D appears as "5.50".
        Assert.Equal("CO000002|5.50", SqlServerStandIn.Rows(mDatabase, "SELECT ReceiptNumber, Amount FROM Receipts WHERE ReceiptID = IDENT_CURRENT('Receipts')")(0))

        Dim documentID = StoreDocument("20030715000001234", 1, New Date(2003, 7, 15))
        DocumentInstruments.StoreDocumentInstrument(New DocumentInstrument With {.DocumentId = documentID, .InstrumentId = 4, .Book = "12", .Page = "345"})
        Assert.Equal(documentID & "|4|12|345", SqlServerStandIn.Rows(mDatabase, "SELECT DocID, InstrumentID, Book, Page FROM DocInstruments")(0))

        ConversionStorage.DataController.MarriageLicense.StoreLicenses(New List(Of ConversionStorage.Domain.MarriageLicense) From {
            New ConversionStorage.Domain.MarriageLicense With {.LicenseNumber = "ML-7", .RecordeByTitle = "Clerk", .AreApplicantsRelated = True}})
        ConversionStorage.DataController.MarriageParty.StoreMarriageParties(New List(Of ConversionStorage.Domain.MarriageParty) From {
            New ConversionStorage.Domain.MarriageParty With {.LicenseID = 1, .LastName = "Smith", .MarrigeCount = 2}})
        Assert.Equal("ML-7|Clerk|True", SqlServerStandIn.Rows(mDatabase, "SELECT LicenseNumber, RecordedByTitle, AreApplicantsRelated FROM MarriageLicenses WHERE LicenseID = IDENT_CURRENT('MarriageLicenses')")(0))
        Assert.Equal("Smith|2", SqlServerStandIn.Rows(mDatabase, "SELECT LastName, MarriageCount FROM MarriageParties WHERE PartyID = IDENT_CURRENT ('MarriageParties')")(0))
    End Sub

    <Fact>
    Public Sub DepartmentsAreFoundByNameWhateverItsCase()
        SqlServerStandIn.Scalar(mDatabase, "INSERT INTO Departments (DepartmentName) VALUES ('Marriage'), ('Recording')")
        ' The name lookup ignores case: "RECORDING" finds 'Recording', which has ID 2 by insertion
        ' order.
        Assert.Equal(2, GetDepartmentID(mCon, "RECORDING"))
        Assert.Equal(0, GetDepartmentID(mCon, "Vital Records"))
    End Sub

    <Fact>
    Public Sub LeavingTheDestinationBoxLoadsItsDepartments()
        ' Recording is inserted before Marriage, so the alphabetical order checked below comes
        ' from the loading code, not from the insert.
        SqlServerStandIn.Scalar(mDatabase, "INSERT INTO Departments (DepartmentName) VALUES ('Recording'), ('Marriage')")
        Using form As New MidaTra.frmMain
            Dim run As New FormRun(form)
            Dim destination = run.Item(Of TextBox)("txtDestDatabase")
            destination.Text = mDatabase
            ' OnLeave is protected, so it is invoked through reflection to raise Leave as if focus
            ' had left the box, without showing the form.
            GetType(Control).GetMethod("OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(destination, New Object() {EventArgs.Empty})
            Dim departments = run.Item(Of ComboBox)("cboDepartments")
            Assert.Equal(New Object() {"Marriage", "Recording"}, departments.Items.Cast(Of Object)().ToArray())
        End Using
    End Sub

End Class
