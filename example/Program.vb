''' <summary>
''' The caller's part, as the add-in that loads this library does it: open the registration dialog.
''' The dialog records the first run and runs the licence check itself.
''' </summary>
Module Program
    <STAThread>
    Sub Main()
        Using dialog As New addinliz.frmTrialversion
            dialog.ShowDialog()
        End Using
    End Sub
End Module
