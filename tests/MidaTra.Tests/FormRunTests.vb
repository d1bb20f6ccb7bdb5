''' <summary>
''' Drives frmMain end to end through FormRun and checks that a failed conversion is reported in the
''' status label as "&lt;conversion&gt; failed: …" while the form stays open. The class shares the
''' "destination" collection, so the same SqlServerStandIn fixture is injected into each instance.
''' </summary>
<Collection("destination")>
Public Class FormRunTests

    Private ReadOnly mServer As SqlServerStandIn

    Public Sub New(ByVal server As SqlServerStandIn)
        mServer = server
    End Sub

    <Fact>
    Public Sub AFailedRunIsReportedAndTheFormStaysOpen()
        Using form As New MidaTra.frmMain
            form.Show()
            ' Only the "ConvertDocs failed:" prefix is checked, so the reason text after it can
            ' vary.
            Dim status = New FormRun(form).Convert("ConvertDocs", "Data Source=127.0.0.1,1;Initial Catalog=none;User ID=sa;Password=x", "records.mdb")
            Assert.StartsWith("ConvertDocs failed:", status)
            Assert.True(form.Visible)
        End Using
    End Sub

    ''' <summary>
    ''' OleDb is not implemented in Mono: these conversions reach their OleDb connection and stop
    ''' there, and the program goes on.
    ''' </summary>
    <Theory>
    <InlineData("ConvertDocs")>
    <InlineData("ConvertLegals")>
    <InlineData("ConvertParties")>
    <InlineData("ReconvertLegals")>
    <InlineData("ConvertNames")>
    <InlineData("ConvertInstrumentNames")>
    <InlineData("ConvertMarriageLicenses")>
    <InlineData("ConvertCustomers")>
    <InlineData("ConvertImagesRalvonix")>
    <InlineData("ConvertImagesDay")>
    <InlineData("ConvertImagesGarsatra")>
    Public Sub OleDbConversionsStopAtOpeningTheirOleDbConnection(ByVal conversion As String)
        Using form As New MidaTra.frmMain
            form.Show()
            ' Each case gets its own empty database, so the expected status depends only on the
            ' conversion's name.
            Dim status = New FormRun(form).Convert(conversion, mServer.NewDatabase(), "records.mdb")
            Assert.Equal(conversion & " failed: OleDb is not implemented.", status)
        End Using
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Class
