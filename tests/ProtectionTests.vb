''' <summary>
''' Sets FirstRun, LastRun and ActivationKey on protection directly, runs its checks under
''' CloseEach, and asserts the forms raised, the results and what reaches the registry. Together the
''' cases fix the 30-day trial bounds, the system-date check and how a wrong code is handled.
''' </summary>
Public Class ProtectionTests
    Inherits RegistryTest

    <Fact>
    Public Sub RunningTrialPassesWithoutDialogOnItsLastDay()
        ' Thirty days after the first run is still inside the trial, so no form opens and the
        ' check passes.
        Dim p As New protection With {.FirstRun = Today.AddDays(-30), .LastRun = Today}
        Dim passed As Boolean
        Assert.Empty(CloseEach(Sub() passed = p.PassRegistration))
        Assert.True(passed)
    End Sub

    <Fact>
    Public Sub SystemDateBeforeLastRunFails()
        ' A last run later than today fails with an invalid-date message.
        Dim p As New protection With {.FirstRun = Today, .LastRun = Today.AddDays(1)}
        Dim passed As Boolean = True
        Assert.Equal({"Lizenzüberprüfung|Ungültiges Systemdatum ?!"}, CloseEach(Sub() passed = p.PassRegistration))
        Assert.False(passed)
    End Sub

    <Fact>
    Public Sub EndedTrialOpensDialogAndFailsWhenCancelled()
        ' One day past the passing case, the ended trial opens the registration dialog, and
        ' cancelling it fails the check.
        Dim p As New protection With {.FirstRun = Today.AddDays(-31), .LastRun = Today}
        Dim passed As Boolean = True
        Assert.Equal({"HOAI-HonorarXLA Produktregistrierung|"}, CloseEach(Sub() passed = p.PassRegistration))
        Assert.False(passed)
    End Sub

    <Fact>
    Public Sub StoredWrongCodeFailsWithinTrialAndIsCleared()
        Dim p As New protection With {.FirstRun = Today, .LastRun = Today, .ActivationKey = WrongCode}
        Dim passed As Boolean = True
        ' Even inside the trial, a stored wrong code is reported, fails the check and is cleared.
        Assert.Equal({"Lizenzüberprüfung|Der Registrierungscode 20000-ABCDE-ABCDE-ABCDE ist fehlerhaft"}, CloseEach(Sub() passed = p.PassRegistration))
        Assert.False(passed)
        Assert.Equal("", p.ActivationKey)
    End Sub

    <Fact>
    Public Sub TrialTextsGiveDaysLeftOrEndedTrial()
        Dim p As New protection With {.FirstRun = Today.AddDays(-12)}
        Assert.Equal("Testversion", p.TrialInfoTitel)
        ' Thirty days minus the twelve already used leaves 18 in the text.
        Assert.Equal("Der Testzeitraum von 30 Tagen ist in 18 Tagen über- schritten. Bitte registrieren Sie die Software.", p.TrialInfo)
        p.FirstRun = Today.AddDays(-31)
        Assert.Equal("Der Testzeitraum von 30 Tagen ist überschritten. Bitte registrieren Sie die Software.", p.TrialInfo)
    End Sub

    <Fact>
    Public Sub RegistrationValidRefusesWrongPartsAndThrowsOnNonHexSerial()
        Assert.False(New protection With {.ActivationKey = WrongCode}.RegistrationValid)
        ' The first five characters are not hex, so parsing throws instead of returning False.
        Assert.Throws(Of FormatException)(Function() New protection With {.ActivationKey = "XYZ12ABCDEABCDEABCDE"}.RegistrationValid)
    End Sub

    <Fact>
    Public Sub RegisterRefusesWrongCodeWithoutStoringIt()
        Dim p As New protection With {.ActivationKey = WrongCode}
        Assert.Equal({Global.addinliz.My.Resources.MsgLizenz & "|Der Registrierungscode ist ungültig"}, CloseEach(AddressOf p.Register))
        Assert.Equal("", p.ActivationKey)
        ' A refused code never creates the product key.
        Assert.Null(Registry.LocalMachine.OpenSubKey(ProductKey))
    End Sub

    <Fact>
    Public Sub DoRegistrierungCreatesProductKeyThenOverwritesRegKey()
        Dim p As New protection With {.ActivationKey = WrongCode}
        p.DoRegistrierung()
        ' Only the first group changes, so the second call must replace RegKey in the existing
        ' key.
        p.ActivationKey = "ABCDE" & WrongCode.Substring(5)
        p.DoRegistrierung()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ProductKey)
            Assert.Equal("ABCDE" & WrongCode.Substring(5), key.GetValue("RegKey"))
        End Using
    End Sub
End Class
