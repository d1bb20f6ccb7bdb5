Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free loopback port for the tests that need
''' a destination, and ends it with them. Each test takes a new database made from src/Schema.sql.
''' </summary>
Public Class SqlServerStandIn
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Private ReadOnly mServer As Process
    Private ReadOnly mPort As Integer
    Private ReadOnly mData As String

    Public Sub New()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        mPort = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim configuration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
        Dim server As String = Path.Combine(Root, "stubs", "SqlServer", "bin", configuration, "net10.0", "SqlServer.dll")
        mData = Path.Combine(Path.GetTempPath(), "midatra-" & Guid.NewGuid().ToString("N"))
        Dim start As New ProcessStartInfo("dotnet", String.Format("""{0}"" --port {1} --data ""{2}"" --schema ""{3}""",
                                          server, mPort, mData, Path.Combine(Root, "src", "Schema.sql"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        mServer = Process.Start(start)
        Dim line As String
        Do
            line = mServer.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line.StartsWith("listening")
    End Sub

    Private Shared Function FindRoot() As String
        Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(folder.FullName, "MidaTra.sln"))
            folder = folder.Parent
        Loop
        Return folder.FullName
    End Function

    ''' <summary>
    ''' The connection string of a new, empty database made from the schema.
    ''' </summary>
    Public Function NewDatabase() As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog=db{1};User ID=sa;Password=x", mPort, Guid.NewGuid().ToString("N"))
    End Function

    ''' <summary>
    ''' Runs SQL with @p0, @p1, ... taking the values given, and returns the first column of the
    ''' first row.
    ''' </summary>
    Public Shared Function Scalar(ByVal database As String, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using con As New SqlConnection(database), cmd As New SqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' The rows of a query, each as its values joined by "|", in the order the query gives.
    ''' </summary>
    Public Shared Function Rows(ByVal database As String, ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using con As New SqlConnection(database), cmd As New SqlCommand(sql, con)
            con.Open()
            Using rdr = cmd.ExecuteReader()
                Do While rdr.Read()
                    Dim values(rdr.FieldCount - 1) As Object
                    rdr.GetValues(values)
                    result.Add(String.Join("|", values))
                Loop
            End Using
        End Using
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mServer.Kill()
        mServer.WaitForExit()
        mServer.Dispose()
        Directory.Delete(mData, True)
    End Sub

End Class

<CollectionDefinition("destination")>
Public Class DestinationCollection
    Implements ICollectionFixture(Of SqlServerStandIn)
End Class
