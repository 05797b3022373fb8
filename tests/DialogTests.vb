''' <summary>
''' Drives frmTrialversion through CloseEach in two registry states: with no ClassesRoot class key
''' it shows the registration dialog, and with that key and a stored wrong code it only raises a
''' licence message. Values read inside the modal loop are kept in locals and checked after
''' ShowDialog returns.
''' </summary>
Public Class DialogTests
    Inherits RegistryTest

    <Fact>
    Public Sub OpensUnregisteredTakesCodeAndCancels()
        Using dialog As New frmTrialversion
            ' Each capture starts at the opposite of its expected value, so the assertions fail if
            ' the callback never runs.
            Dim boxesAtStart As String = Nothing, okAtStart As Boolean = True
            Dim focusAfterPart As Control = Nothing, okForIncomplete As Boolean = True, okForWrong As Boolean = True
            Dim seen = CloseEach(Sub() dialog.ShowDialog(),
                Sub(f)
                    boxesAtStart = Boxes(dialog)
                    okAtStart = dialog.OK_Button.Enabled
                    ' A full five-character first part moves focus to the second box, which the
                    ' later Same assertion checks.
                    dialog.txtRegCodePart1.Text = WrongCode.Substring(0, 5)
                    focusAfterPart = dialog.ActiveControl
                    dialog.txtRegCodePart2.Text = WrongCode.Substring(5, 5)
                    ' Four of five characters, so the code is incomplete and OK must stay
                    ' disabled.
                    dialog.txtRegCodePart3.Text = WrongCode.Substring(10, 4)
                    okForIncomplete = dialog.OK_Button.Enabled
                    dialog.txtRegCodePart3.Text = WrongCode.Substring(10, 5)
                    dialog.txtRegCodePart4.Text = WrongCode.Substring(15, 5)
                    okForWrong = dialog.OK_Button.Enabled
                End Sub)

            ' Only the dialog is seen, so typing the complete wrong code opens no message box.
            Assert.Equal({"HOAI-HonorarXLA Produktregistrierung|"}, seen)
            Assert.NotNull(dialog.Icon)
            Assert.Equal("Testversion", dialog.lblVersion.Text)
            Assert.Equal(dialog.MyProtection.TrialInfo, dialog.txtTestzeitraum.Text)
            Assert.Equal("", boxesAtStart)
            Assert.False(dialog.txtRegCodePart1.ReadOnly)
            Assert.False(okAtStart)
            Assert.Equal(FlatStyle.System, dialog.OK_Button.FlatStyle)
            Assert.Same(dialog.txtRegCodePart2, focusAfterPart)
            Assert.False(okForIncomplete)
            Assert.False(okForWrong)
            ' Closing through Cancel leaves Cancel as the result and empties all four boxes.
            Assert.Equal(DialogResult.Cancel, dialog.DialogResult)
            Assert.Equal("", Boxes(dialog))
        End Using
        ' With no ClassesRoot class key, which is removed before each test, both run dates land
        ' under CurrentUser.
        Using runs As RegistryKey = Registry.CurrentUser.OpenSubKey(ClassKey)
            Assert.Equal(Today, CDate(runs.GetValue("FR")))
            Assert.Equal(Today, CDate(runs.GetValue("LR")))
        End Using
    End Sub

    Private Shared Function Boxes(ByVal dialog As frmTrialversion) As String
        Return dialog.txtRegCodePart1.Text & dialog.txtRegCodePart2.Text & dialog.txtRegCodePart3.Text & dialog.txtRegCodePart4.Text
    End Function

    <Fact>
    Public Sub ShownWithClassKeyKeepsRunsAndClosesOnStoredWrongCode()
        ' With this key present, the run dates are read back from ClassesRoot below.
        Registry.ClassesRoot.CreateSubKey(ClassKey).Close()
        Call New protection With {.ActivationKey = WrongCode}.DoRegistrierung()
        Using dialog As New frmTrialversion
            ' The stored code is reported in dashed groups of five, and this message is the only
            ' form caught.
            Assert.Equal({"Lizenzüberprüfung|Der Registrierungscode 20000-ABCDE-ABCDE-ABCDE ist fehlerhaft"}, CloseEach(Sub() dialog.ShowDialog()))
            Assert.True(dialog.txtRegCodePart1.ReadOnly)
        End Using
        Using runs As RegistryKey = Registry.ClassesRoot.OpenSubKey(ClassKey)
            Assert.Equal(Today, CDate(runs.GetValue("FR")))
            Assert.Equal(Today, CDate(runs.GetValue("LR")))
            Assert.Null(runs.GetValue("LR_key40"))
        End Using
    End Sub
End Class
