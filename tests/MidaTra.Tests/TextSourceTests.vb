Imports System.IO

''' <summary>
''' The conversions that read text exports through the text driver stand-in, each run from the form
''' into the SQL Server stand-in.
''' </summary>
<Collection("destination")>
Public Class TextSourceTests
    Implements IDisposable

    Private ReadOnly mDatabase As String
    ''' <summary>
    ''' Every text file written by the tests lives in this temp folder, which the text driver reads
    ''' through Dbq and Dispose deletes.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "midatra-text-" & Guid.NewGuid().ToString("N"))

    Public Sub New(ByVal server As SqlServerStandIn)
        mDatabase = server.NewDatabase()
        Directory.CreateDirectory(mFolder)
    End Sub

    ''' <summary>
    ''' Writes the text file and runs the conversion on the folder; returns the status line.
    ''' </summary>
    Private Function Convert(ByVal conversion As String, ByVal fileName As String, ByVal ParamArray lines() As String) As String
        ' The file is written before the conversion runs, so the driver finds it by name in the
        ' folder.
        File.WriteAllLines(Path.Combine(mFolder, fileName), lines)
        Using form As New MidaTra.frmMain
            form.Show()
            Return New FormRun(form).Convert(conversion, mDatabase, "Driver={Microsoft Text Driver (*.txt; *.csv)};Dbq=" & mFolder)
        End Using
    End Function

    ''' <summary>
    ''' Reads the whole MidaTra.log from the test output folder; the assertions look for substrings
    ''' in it.
    ''' </summary>
    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MidaTra.log"))
    End Function

    ''' <summary>
    ''' DocNumbers '123' and '124' become DocIDs 1 and 2. The source files refer to them
    ''' zero-padded, e.g. 000123.
    ''' </summary>
    Private Sub AddDocuments()
        SqlServerStandIn.Scalar(mDatabase, "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('123', 1), ('124', 1)")
    End Sub

    <Fact>
    Public Sub CitiesComeFirstAndEachSubdivisionFindsItsCityByName()
        ' This city file is written directly and read alongside the subdivision file passed to
        ' Convert. Its third row has an empty description and is absent from the expected Cities.
        File.WriteAllLines(Path.Combine(mFolder, "CCAXREP.txt"), {"""Municipality Code"",""Municipality Description""", """01"",""Madison""", """02"",""Middleton""", """03"","""""})
        ' At 75 characters this name is over the 70 that get stored, which triggers the truncation
        ' log entry.
        Dim longName As String = New String("x"c, 75)
        Dim status = Convert("ConvertCitiesAndSubs", "CCAYREP.txt", "MunicipalityDescription,SubdivisionCode,SubdivisionDescription",
                             "MIDDLETON,S1,Pheasant Branch", "Madison,," & longName)
        Assert.Equal("ConvertCitiesAndSubs finished.", status)
        Assert.Equal({"1|Madison|01", "2|Middleton|02"}, SqlServerStandIn.Rows(mDatabase, "SELECT CityID, CityName, CityCode FROM Cities"))
        ' "MIDDLETON" finds Middleton (CityID 2) despite the different case. An empty subdivision
        ' code is stored as UNKNOWN.
        Assert.Equal({"2|S1|Pheasant Branch", "1|UNKNOWN|" & longName.Substring(0, 70)},
                     SqlServerStandIn.Rows(mDatabase, "SELECT CityID, SubCode, SubdivisionName FROM Subdivisions"))
        Assert.Contains("Truncating subdivision " & longName.Substring(0, 70), Log())
    End Sub

    <Fact>
    Public Sub AddressesGoToTheGranteeAtTheRecordNumber()
        AddDocuments()
        ' PartyIDs are 1 for the grantor (type 1), 2 for ANN and 3 for BOB (type 2, sort orders 1
        ' and 2). A GRec of 1 or 2 selects the grantee with that SortOrder.
        SqlServerStandIn.Scalar(mDatabase, "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (1, 'GRANTOR', 1, 1), (1, 'ANN', 2, 1), (1, 'BOB', 2, 2)")
        Dim status = Convert("ConvertPartyAddresses", "rcgrna.txt", "DocNumber,GFlag,GRec,Addr1,Addr2,City,State,Zip",
                             "000123,2,1,1 Main St,,Madison,WI,537031234", "000123,2,2,2 Oak Ave,Apt 3,Verona,WI,53593",
                             "000999,2,1,3 Elm St,,Madison,WI,53703")
        Assert.Equal("ConvertPartyAddresses finished.", status)
        ' A nine-digit zip such as 537031234 becomes 53703-1234, while a five-digit one is kept as
        ' is.
        Assert.Equal({"2|1 Main St||Madison|WI|53703-1234", "3|2 Oak Ave|Apt 3|Verona|WI|53593"},
                     SqlServerStandIn.Rows(mDatabase, "SELECT PartyID, Address1, Address2, City, State, Zip FROM PartyAddresses"))
        ' 000999 matches no document and is logged with its leading zeros dropped.
        Assert.Contains("Document 999 had no grantee in Document Pro.", Log())
    End Sub

    <Fact>
    Public Sub RepeatedRelationsLinkOnceAndAMissingMainDocumentIsLogged()
        AddDocuments()
        ' The repeated 123→124 pair is stored once. 123→777 has no document, so it is stored with
        ' RelatedDocID 0 and the number 777 kept. The unknown 555 and the empty main number are
        ' logged only.
        Dim status = Convert("ConvertRelatedDocs", "rcxrf.txt", "DocNumber,RelatedDocNum",
                             "000123,000124", "000123,000124", "000123,000777", "000555,000123", ",000124")
        Assert.Equal("ConvertRelatedDocs finished.", status)
        Assert.Equal({"2|1|", "0|1|777"}, SqlServerStandIn.Rows(mDatabase, "SELECT RelatedDocID, DocID, RelatedDocNumber FROM RelatedDocs"))
        Assert.Contains("DocNumber 555 no document found for related doc .", Log())
        Assert.Contains("DocNumber  no document found for related doc .", Log())
    End Sub

    <Fact>
    Public Sub ParcelsAttachOnceAndOnlyWhenNumeric()
        AddDocuments()
        Dim status = Convert("ConvertAssessorNumbers", "rcpcl.txt", "DocNumber,Parcel",
                             "000123,12-345", "000123,12-345", "000123,A12", "000124,0", "000998,77", ",55")
        Assert.Equal("ConvertAssessorNumbers finished.", status)
        ' Of all the rows, only 12-345 for document 1 is stored, and only once. A12 and the 0 for
        ' document 124 are dropped, and FromReceipt is False.
        Assert.Equal({"1|12-345|False"}, SqlServerStandIn.Rows(mDatabase, "SELECT DocID, AssessorNumber, FromReceipt FROM AssessorNumbers"))
        ' Rows whose document number finds no document are logged with the parcel they carried,
        ' including the row with an empty number.
        Assert.Contains("DocNumber 998 no document found for parcel 77.", Log())
        Assert.Contains("DocNumber  no document found for parcel 55.", Log())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mFolder, True)
    End Sub

End Class
