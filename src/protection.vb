' Decides whether the program may run, using either a 20-character activation key or a 30-day
' trial counted from FirstRun. FirstRun, LastRun and ActivationKey are set from outside through
' their properties, and this class reads them back but never stores them anywhere.
' PassRegistration is the entry point: it checks the key with RegistrationValid, or falls back to
' trial rules and the trial dialog. Register validates a key and then has DoRegistrierung write it
' to the machine-wide registry. Any failure clears ActivationKey, which also makes IsRegistered
' false.
Option Explicit On 
Imports Microsoft.Win32.Registry

Public Class protection


    Private mFirstRun As Date
    Private mLastRun As Date
    Private mIsTrialPeriod As Boolean
    Private mActivationKey As String

    ''' <summary>
    ''' Berechnet, ob die Software freigestzt werden darf.
    ''' </summary>
    ReadOnly Property PassRegistration() As Boolean


        Get

            ' The result starts as False, so every branch that does not set True denies the start.
            Dim bPassRegistration As Boolean = False


            '''''''Lizenz die gesperrt worden sind

            If IsBlockedUp(ActivationKey) Then
                MsgBox("Der Registrierungscode " & RegCodePart1 & "-" & RegCodePart2 & "-" & RegCodePart3 & "-" & RegCodePart4 & " ist nicht mehr gültig. Bitte wenden Sie sich an MelraRo", MsgBoxStyle.Critical, "Lizenzüberprüfung")
                bPassRegistration = False
                ' Clearing the key makes the IsRegistered check below take the trial path.
                ActivationKey = ""
            End If

            '''''''Registrierte Version
            If IsRegistered Then
                '''Überprüfen ob es eine richtige Lizenz ist
                If RegistrationValid Then
                    bPassRegistration = True
                Else
                    MsgBox("Der Registrierungscode " & RegCodePart1 & "-" & RegCodePart2 & "-" & RegCodePart3 & "-" & RegCodePart4 & " ist fehlerhaft", MsgBoxStyle.Critical, "Lizenzüberprüfung")
                    bPassRegistration = False
                    ActivationKey = ""

                End If
            Else

                ' A current date earlier than the recorded last run means the system clock was set
                ' back, so the trial is refused.
                If Today < LastRun Then
                    MsgBox("Ungültiges Systemdatum ?!", MsgBoxStyle.Exclamation, "Lizenzüberprüfung")
                    bPassRegistration = False
                ElseIf (Today - FirstRun).Days <= 30 Then

                    bPassRegistration = True
                Else
                    If (Today - FirstRun).Days > 30 Then
                        ' The dialog's own protection instance supplies the key entered there.
                        ' Right after that, only a non-empty key is needed to pass;
                        ' RegistrationValid is not called again in this pass.
                        frmTrialversion.ShowDialog()
                        ActivationKey = frmTrialversion.MyProtection.ActivationKey
                    End If

                    If IsRegistered Then
                        bPassRegistration = True
                    Else
                        bPassRegistration = False
                    End If

                End If
            End If

            Return bPassRegistration

        End Get
    End Property

    ReadOnly Property IsRegistered() As Boolean
        Get
            If mActivationKey <> "" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Property FirstRun() As Date
        Get
            Return mFirstRun
        End Get
        Set(ByVal Value As Date)
            mFirstRun = Value
        End Set
    End Property

    Property LastRun() As Date
        Get
            Return mLastRun
        End Get
        Set(ByVal Value As Date)
            mLastRun = Value
        End Set
    End Property

    ReadOnly Property VerbleibendeZeit() As Integer
        Get
            ' Compares calendar dates only. For a first run 10 days ago the result is 30 - 10 =
            ' 20; after day 30 the value becomes negative.
            VerbleibendeZeit = 30 - (Today.Date - mFirstRun.Date).Days
        End Get
    End Property

    Property ActivationKey() As String
        Get
            Return mActivationKey
        End Get
        Set(ByVal Value As String)
            mActivationKey = Value
        End Set
    End Property

    Public Property IsTrialPeriod()
        Get
            ' The period is inclusive: day 30 still counts as trial and day 31 does not, matching
            ' the check in PassRegistration. The setter's value is overwritten by the next read.
            If (Today - FirstRun).Days <= 30 Then
                mIsTrialPeriod = True
            Else
                mIsTrialPeriod = False
            End If
            Return mIsTrialPeriod
        End Get

        Set(ByVal Value)
            mIsTrialPeriod = Value
        End Set
    End Property

    Sub Register()

        ' RegistrationValid sits outside the Try, so an exception from parsing the key reaches the
        ' caller of Register.
        If RegistrationValid Then
            Try
                DoRegistrierung()
            Catch ex As Exception
                MsgBox("Fehler beim Start des Registrierungsprozesses.", MsgBoxStyle.Exclamation, My.Resources.MsgLizenz)
                ActivationKey = ""
            End Try
        Else
            ActivationKey = ""
            MsgBox("Der Registrierungscode ist ungültig", MsgBoxStyle.Exclamation, My.Resources.MsgLizenz)
            Exit Sub
        End If
    End Sub

    ReadOnly Property TrialInfoTitel() As String
        Get
            Select Case IsRegistered
                Case True
                    Return "Registrierte Version"
                Case Else
                    Return "Testversion"
            End Select
        End Get
    End Property

    ReadOnly Property TrialInfo() As String
        Get
            Select Case IsRegistered
                Case True
                    Return "Die Software ist ordnungsgemäß registriert."
                Case Else
                    If IsTrialPeriod = False Then
                        Return "Der Testzeitraum von 30 Tagen ist überschritten. Bitte registrieren Sie die Software."
                    Else
                        Return "Der Testzeitraum von 30 Tagen ist in " & VerbleibendeZeit & " Tagen über- schritten. Bitte registrieren Sie die Software."
                    End If
            End Select
        End Get
    End Property

    ReadOnly Property RegCodePart1() As String
        Get
            ' The key is read as four 5-character groups starting at positions 1, 6, 11 and 16.
            ' Mid returns a shorter or empty string when the key is too short, so these never
            ' throw.
            Return Mid(ActivationKey, 1, 5)
        End Get
    End Property

    ReadOnly Property RegCodePart2() As String
        Get
            Return Mid(ActivationKey, 6, 5)
        End Get
    End Property

    ReadOnly Property RegCodePart3() As String
        Get
            Return Mid(ActivationKey, 11, 5)
        End Get
    End Property

    ReadOnly Property RegCodePart4() As String
        Get
            Return Mid(ActivationKey, 16, 5)
        End Get
    End Property

    ReadOnly Property RegistrationValid() As Boolean
        Get

            Dim t1 As Boolean
            Dim t2 As Boolean
            Dim t3 As Boolean
            Dim t4 As Boolean
            Dim TeilA As Integer
            Dim TeilB As Integer
            Dim TeilC As Integer
            Dim Seriennummer As Integer

            ' The first group is parsed as hexadecimal. Empty or non-hex text makes
            ' Convert.ToInt32 throw instead of returning False.
            Seriennummer = Convert.ToInt32(Mid(ActivationKey, 1, 5), 16)
            TeilA = Int((Seriennummer) * 3.856)
            ' The division produces a Double that is implicitly converted to Integer with banker's
            ' rounding, so an odd sum ending in .5 rounds to the even neighbour.
            TeilB = (Seriennummer + TeilA) / 2
            TeilC = Int((TeilB) * 1.27)

            t1 = False
            t2 = False
            t3 = False
            t4 = False

            'Schlüssel gütigkeitsprüfung der Seriennummer
            If (Seriennummer) >= 100000 And (Seriennummer) <= 1000000 Then
                t1 = True
            End If
            ' Each later group must equal the first five characters of the uppercase hex form of
            ' its derived value. The comparison uses the key text exactly as entered.
            If Mid(Hex(TeilA), 1, 5) = Mid((ActivationKey), 6, 5) Then
                t2 = True
            End If
            If Mid(Hex(TeilB), 1, 5) = Mid(ActivationKey, 11, 5) Then
                t3 = True
            End If
            If Mid(Hex(TeilC), 1, 5) = Mid(ActivationKey, 16, 5) Then
                t4 = True
            End If


            ' Schlüssel gültig
            If t1 = True And t2 = True And t3 = True And t4 = True Then
                Return True
            Else
                ' Schlüssel ungültig
                Return False
            End If


        End Get
    End Property

    Sub DoRegistrierung()
        Try
            Dim regPfadKey As String = "Software\MelraRo\HOAI-HonorarXLA 3.0"
            ' The key is opened writable under HKEY_LOCAL_MACHINE and created when it is missing.
            ' Writing there usually needs administrator rights, and a refusal ends up in the Catch
            ' below.
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(regPfadKey, True)

            If key Is Nothing Then
                ' Key existiert noch nicht, also muss er erstmal erstellt 
                Dim key2 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(regPfadKey)
                ' The full key is stored as the string value RegKey.
                key2.SetValue("RegKey", ActivationKey)
                key2.Close()
            Else
                key.SetValue("RegKey", ActivationKey)
                key.Close()
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Lizensieren.", MsgBoxStyle.Exclamation)
            ' On failure the key is cleared, so IsRegistered reports false afterwards.
            ActivationKey = ""
        End Try
    End Sub

    Function IsBlockedUp(ByVal mKey As String) As Boolean
        Return False
    End Function

End Class
