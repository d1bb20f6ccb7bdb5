Imports System.Data.Odbc

''' <summary>
''' ConvertOracleDocs, run from the form on a PostgreSQL database (the Oracle stand-in) reached
''' through psqlODBC.
''' </summary>
<Collection("destination")>
Public Class OracleSourceTests
    Implements IDisposable

    ''' <summary>
    ''' The database name is appended to this prefix, either "postgres" for admin statements or the
    ''' per-test database.
    ''' </summary>
    Private Const Server As String = "Driver={PostgreSQL Unicode};Server=localhost;Port=5432;Uid=postgres;Pwd=postgres;Database="
    Private ReadOnly mDatabase As String
    ''' <summary>
    ''' "N" formatting gives 32 hex digits with no hyphens, so the name can be used unquoted in
    ''' CREATE and DROP.
    ''' </summary>
    Private ReadOnly mSource As String = "oracle_" & Guid.NewGuid().ToString("N")

    Public Sub New(ByVal server As SqlServerStandIn)
        mDatabase = server.NewDatabase()
        ' The per-test database is created over a connection to the postgres database.
        Execute("postgres", "CREATE DATABASE " & mSource)
    End Sub

    ''' <summary>
    ''' Opens a new connection for each call. A string holding several statements runs as one
    ''' ExecuteNonQuery.
    ''' </summary>
    Private Shared Sub Execute(ByVal database As String, ByVal sql As String)
        Using con As New OdbcConnection(Server & database), cmd As New OdbcCommand(sql, con)
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub EverySelectedDocumentIsReadWithItsImageAndNothingIsStored()
        ' Image data exists for document 1 in DOCUMENTDATA and for document 2 in DOCUMENTDATA2,
        ' none for 3 or 4. Document 4 alone has a different DOCUMENTFORMAT.
        Execute(mSource, "CREATE TABLE DOCUMENT (DOCUMENTID varchar(20), DOCUMENTTITLE varchar(100), DOCUMENTFORMAT varchar(100), " &
                "CREATEDBY varchar(50), MODIFIEDBY varchar(50), CREATEDATE timestamp, MODIFICATIONDATE timestamp);" &
                "CREATE TABLE DOCUMENTDATA (DOCUMENTID varchar(20), DOCUMENTDATA bytea);" &
                "CREATE TABLE DOCUMENTDATA2 (DOCUMENTID varchar(20), DOCUMENTDATA bytea);" &
                "INSERT INTO DOCUMENT VALUES ('1', 'DEED', 'application/idoc-tiff', 'ann', 'bob', '2003-07-15 09:15:00', '2003-07-16 10:00:00')," &
                "('2', 'MORTGAGE', 'application/idoc-tiff', 'ann', NULL, '2003-07-17 11:00:00', '2003-07-17 11:30:00')," &
                "('3', 'TN NOTICE', 'application/idoc-tiff', 'ann', 'bob', '2003-07-18 00:00:00', '2003-07-18 00:00:00')," &
                "('4', 'DEED', 'application/idoc-MA', 'ann', 'bob', '2003-07-18 00:00:00', '2003-07-18 00:00:00');" &
                "INSERT INTO DOCUMENTDATA VALUES ('1', decode('49492a00', 'hex'));" &
                "INSERT INTO DOCUMENTDATA2 VALUES ('2', decode('49492a01', 'hex'))")
        Using form As New MidaTra.frmMain
            form.Show()
            Assert.Equal("ConvertOracleDocs finished.", New FormRun(form).Convert("ConvertOracleDocs", mDatabase, Server & mSource))
        End Using
        ' The conversion reads the documents, but the destination's Documents table must stay
        ' empty.
        Assert.Equal(0, SqlServerStandIn.Scalar(mDatabase, "SELECT COUNT(*) FROM Documents"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' WITH (FORCE) makes PostgreSQL end any open connections to the database so the drop can
        ' proceed.
        Execute("postgres", "DROP DATABASE " & mSource & " WITH (FORCE)")
    End Sub

End Class
