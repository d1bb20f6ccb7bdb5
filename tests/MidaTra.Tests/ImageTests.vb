Imports System.IO

''' <summary>
''' The image conversions that run here, from the form, on a folder of pages into the SQL Server
''' stand-in and the image root under the destination's resource_path.
''' </summary>
<Collection("destination")>
Public Class ImageTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own database from the shared server, so Documents rows seeded here get
    ''' DocIDs 1 and 2 and no rows carry over from other tests.
    ''' </summary>
    Private ReadOnly mDatabase As String
    ''' <summary>
    ''' Every path the tests touch lives under this per-instance temp folder, and Dispose deletes it
    ''' recursively.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "midatra-images-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mSource As String = Path.Combine(mFolder, "pages")
    ''' <summary>
    ''' mRoot is written as the resource_path option, so converted images land under the temp folder
    ''' rather than anywhere shared.
    ''' </summary>
    Private ReadOnly mRoot As String = Path.Combine(mFolder, "resources")

    ''' <summary>
    ''' The seeding order matters: Recording is the only department, so the Documents rows can name
    ''' DepartmentID 1. The record dates of 15 and 16 July 2003 decide the day folders that Target
    ''' builds.
    ''' </summary>
    Public Sub New(ByVal server As SqlServerStandIn)
        mDatabase = server.NewDatabase()
        Directory.CreateDirectory(mSource)
        ' Scalar serves only to execute the insert here; its return value is ignored.
        SqlServerStandIn.Scalar(mDatabase, "INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', @p0)", mRoot)
        SqlServerStandIn.Scalar(mDatabase, "INSERT INTO Departments (DepartmentName) VALUES ('Recording')")
        SqlServerStandIn.Scalar(mDatabase, "INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES ('100', 1, @p0), ('200', 1, @p1)",
                                New Date(2003, 7, 15, 9, 15, 0), New Date(2003, 7, 16))
    End Sub

    ''' <summary>
    ''' Runs the conversion on the page folder, the text driver on that folder as its source, in the
    ''' copy mode given by its radio button's name; returns the status line.
    ''' </summary>
    Private Function Convert(ByVal conversion As String, ByVal copyMode As String) As String
        Using form As New MidaTra.frmMain
            form.Show()
            Dim run As New FormRun(form)
            run.Item(Of TextBox)("txtSrcImages").Text = mSource
            run.Item(Of ComboBox)("cboDepartments").Text = "Recording"
            ' copyMode is the control name of a radio button: radCopy, radCopySkip or radMove in
            ' these tests.
            run.Item(Of RadioButton)(copyMode).Checked = True
            ' Dbq points at the page folder, so the text driver reads the index files from the
            ' same folder that holds the pages.
            Return run.Convert(conversion, mDatabase, "Driver={Microsoft Text Driver (*.txt; *.csv)};Dbq=" & mSource)
        End Using
    End Function

    ''' <summary>
    ''' For example, Target("15", "100-0001.tif") gives
    ''' mRoot\Images\Recording\2003\Jul\15\100-0001.tif. The RelativePath column stores only the
    ''' part from Recording onward.
    ''' </summary>
    Private Function Target(ByVal day As String, ByVal fileName As String) As String
        Return Path.Combine(mRoot, "Images", "Recording", "2003", "Jul", day, fileName)
    End Function

    ''' <summary>
    ''' Each row reads "DocID|RelativePath|FileName|PageNumber", in ImageID (insertion) order.
    ''' </summary>
    Private Function ImageRows() As List(Of String)
        Return SqlServerStandIn.Rows(mDatabase, "SELECT DocID, RelativePath, FileName, PageNumber FROM Images ORDER BY ImageID")
    End Function

    ''' <summary>
    ''' Each page holds "page " plus its own name, so a target's content shows which source file was
    ''' placed there.
    ''' </summary>
    Private Sub AddPages(ByVal ParamArray names() As String)
        For Each name In names
            File.WriteAllText(Path.Combine(mSource, name), "page " & name)
        Next
    End Sub

    ''' <summary>
    ''' Builds an 18-field comma line: the document number is the third field, the created date the
    ''' seventeenth and the page file name the last. The other values only fill positions.
    ''' </summary>
    Private Shared Function IndexLine(ByVal docNumber As String, ByVal created As String, ByVal fileName As String) As String
        Return String.Format("a,b,{0},d,12,f,345,h,i,j,k,l,m,n,o,p,{1},{2}", docNumber, created, fileName)
    End Function

    <Fact>
    Public Sub IndexedPagesMoveIntoTheirDayFoldersNumberedPerDocument()
        AddPages("P1.TIF", "P2.TIF", "P3.TIF")
        ' The two lines for document 100 become pages 1 and 2 in the order they are listed,
        ' renamed as number-page.tif.
        File.WriteAllLines(Path.Combine(mSource, "A1B.000"), {IndexLine("100", "20030715", "P1.TIF"), IndexLine("100", "20030715", "P2.TIF")})
        File.WriteAllLines(Path.Combine(mSource, "C2D.000"), {IndexLine("200", "20030716", "P3.TIF")})
        Assert.Equal("ConvertImagesQuateVex finished.", Convert("ConvertImagesQuateVex", "radCopy"))
        Assert.Equal({"1|Recording\2003\Jul\15|100-0001.tif|1", "1|Recording\2003\Jul\15|100-0002.tif|2", "2|Recording\2003\Jul\16|200-0001.tif|1"}, ImageRows())
        Assert.Equal("page P2.TIF", File.ReadAllText(Target("15", "100-0002.tif")))
        Assert.Equal("page P3.TIF", File.ReadAllText(Target("16", "200-0001.tif")))
        ' Even with radCopy checked, the assertion expects this conversion to leave no P1.TIF in
        ' the source folder.
        Assert.False(File.Exists(Path.Combine(mSource, "P1.TIF")))
    End Sub

    <Fact>
    Public Sub PagesNumberOnAcrossIndexFilesAndARowWithNoCreatedDateTakes1900()
        AddPages("P1.TIF", "P2.TIF")
        File.WriteAllLines(Path.Combine(mSource, "A1B.000"), {IndexLine("100", "20030715", "P1.TIF")})
        ' An empty created date is the case that lands in Recording\1900\Jan\01. Page numbering
        ' for document 100 continues from the first index file into this one.
        File.WriteAllLines(Path.Combine(mSource, "C2D.000"), {IndexLine("100", "", "P2.TIF")})
        Assert.Equal("ConvertImagesQuateVex finished.", Convert("ConvertImagesQuateVex", "radCopy"))
        ' Sorting by PageNumber and RelativePath keeps the checks independent of which index file
        ' is read first.
        Assert.Equal({"100-0001.tif|1", "100-0002.tif|2"}, SqlServerStandIn.Rows(mDatabase, "SELECT FileName, PageNumber FROM Images ORDER BY PageNumber"))
        Assert.Equal({"Recording\1900\Jan\01", "Recording\2003\Jul\15"}, SqlServerStandIn.Rows(mDatabase, "SELECT RelativePath FROM Images ORDER BY RelativePath"))
    End Sub

    <Fact>
    Public Sub PagesAreCopiedIntoTheFolderOfTheirDocumentsRecordDay()
        ' In this mode the document number and page come from the file name: 100-0002.tif is
        ' document 100, page 2. The folder comes from the document's RecordDateTime.
        AddPages("100-0001.tif", "100-0002.tif", "200-0001.tif")
        Assert.Equal("ConvertImages finished.", Convert("ConvertImages", "radCopy"))
        ' Rows are sorted before comparing, so the test doesn't fix the order of inserts.
        Assert.Equal({"1|Recording\2003\Jul\15|100-0001.tif|1", "1|Recording\2003\Jul\15|100-0002.tif|2", "2|Recording\2003\Jul\16|200-0001.tif|1"},
                     ImageRows().OrderBy(Function(row) row).ToList())
        Assert.Equal("page 200-0001.tif", File.ReadAllText(Target("16", "200-0001.tif")))
        Assert.True(File.Exists(Path.Combine(mSource, "200-0001.tif")))
    End Sub

    <Fact>
    Public Sub CopySkipKeepsAnExistingTarget()
        AddPages("100-0001.tif", "100-0002.tif")
        ' A target placed in advance with the content "kept" shows whether radCopySkip overwrites
        ' it. The second page still has to be copied.
        Directory.CreateDirectory(Path.GetDirectoryName(Target("15", "100-0001.tif")))
        File.WriteAllText(Target("15", "100-0001.tif"), "kept")
        Assert.Equal("ConvertImages finished.", Convert("ConvertImages", "radCopySkip"))
        Assert.Equal("kept", File.ReadAllText(Target("15", "100-0001.tif")))
        Assert.Equal("page 100-0002.tif", File.ReadAllText(Target("15", "100-0002.tif")))
    End Sub

    <Fact>
    Public Sub MoveLeavesNoSourceFile()
        AddPages("100-0001.tif")
        Assert.Equal("ConvertImages finished.", Convert("ConvertImages", "radMove"))
        Assert.Equal("page 100-0001.tif", File.ReadAllText(Target("15", "100-0001.tif")))
        ' With radMove the source folder has to end up with no files at all.
        Assert.Empty(Directory.GetFiles(mSource))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mFolder, True)
    End Sub

End Class
