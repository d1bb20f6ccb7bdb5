' The tests drive Windows Forms, which under Mono takes one thread at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives frmMain as a user does: fills its boxes, picks a conversion and presses Convert.
''' </summary>
Public Class FormRun

    Private ReadOnly mForm As Form

    Public Sub New(ByVal form As Form)
        mForm = form
    End Sub

    Public Function Item(Of T As Control)(ByVal name As String) As T
        Return DirectCast(mForm.Controls(name), T)
    End Function

    ''' <summary>
    ''' Returns the status label's text once the run has ended.
    ''' </summary>
    Public Function Convert(ByVal conversion As String, ByVal destination As String, ByVal source As String) As String
        Item(Of TextBox)("txtDestDatabase").Text = destination
        Item(Of TextBox)("txtSrcDatabase").Text = source
        Item(Of ListBox)("lstConversions").SelectedItem = conversion
        Item(Of Button)("btnConvert").PerformClick()
        Return Item(Of Label)("lblStatus").Text
    End Function

End Class
