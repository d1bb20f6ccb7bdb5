Public Class FormRunTests

    <Fact>
    Public Sub AFailedRunIsReportedAndTheFormStaysOpen()
        Using form As New MidaTra.frmMain
            form.Show()
            Dim run As New FormRun(form)
            Dim status = run.Convert("ConvertDocs", "Data Source=127.0.0.1,1;Initial Catalog=none;User ID=sa;Password=x", "records.mdb")
            Assert.StartsWith("ConvertDocs failed:", status)
            Assert.True(form.Visible)
        End Using
    End Sub

End Class
