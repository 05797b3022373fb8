' Displays the trial and registration state held in a protection object and lets the user enter a
' 20-character code in four boxes of five characters. The stored activation key is read from the
' local machine registry into that object before its display properties are used. When the form is
' first shown, first-run and last-run dates are written to a registry key. The form closes if the
' protection object rejects the registration state. Each text change calls enableOK, which writes
' the typed code into the shared ActivationKey and enables OK only when the code validates. OK
' then calls Register with that key.
Imports System
Imports Microsoft.Win32
Imports System.Security
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ApplicationServices
Public Class frmTrialversion

    ''' <summary>
    ''' Shared by every handler; the ActivationKey that enableOK sets here is the one Register later
    ''' works with.
    ''' </summary>
    Friend MyProtection As protection = New protection
    ''' <summary>
    ''' Opened read-only when the form is constructed and closed in the Load handler, so it is read
    ''' only once.
    ''' </summary>
    Dim RegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\MelraRo\HOAI-HonorarXLA 3.0")
    
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf ein.

    End Sub

    ''' <summary>
    ''' MyBase.OnLoad raises Load first, so the stored key and text boxes are set before enableOK
    ''' evaluates them; non-administrators get the shield icon on OK.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If Not IsAdmin() Then
            AddShield(OK_Button)
        End If
        enableOK()
    End Sub

    ''' <summary>
    ''' ActivationKey is assigned before TrialInfoTitel, TrialInfo and IsRegistered are read.
    ''' </summary>
    Private Sub frmTrialversion_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not (RegKey Is Nothing) Then
            MyProtection.ActivationKey = RegKey.GetValue("RegKey")
            RegKey.Close()
        End If
        lblVersion.Text = MyProtection.TrialInfoTitel
        txtTestzeitraum.Text = MyProtection.TrialInfo

        ' Registered users see their stored code read-only; otherwise the boxes are emptied and
        ' made editable for entry.
        If MyProtection.IsRegistered Then
            txtRegCodePart1.ReadOnly = True
            txtRegCodePart2.ReadOnly = True
            txtRegCodePart3.ReadOnly = True
            txtRegCodePart4.ReadOnly = True
            txtRegCodePart1.Text = MyProtection.RegCodePart1
            txtRegCodePart2.Text = MyProtection.RegCodePart2
            txtRegCodePart3.Text = MyProtection.RegCodePart3
            txtRegCodePart4.Text = MyProtection.RegCodePart4
        Else
            txtRegCodePart1.ReadOnly = False
            txtRegCodePart2.ReadOnly = False
            txtRegCodePart3.ReadOnly = False
            txtRegCodePart4.ReadOnly = False
            txtRegCodePart1.Text = ""
            txtRegCodePart2.Text = ""
            txtRegCodePart3.Text = ""
            txtRegCodePart4.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Declares the user32 SendMessage function used to send a button message.
    ''' </summary>
    Public Class Win32
        <Runtime.InteropServices.DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Friend Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As UInt32, ByVal wparam As UInt32, ByVal lparam As UInt32) As UInt32
        End Function
        ''' <summary>
        ''' Sent with lParam 1 to make the button draw the shield icon.
        ''' </summary>
        Friend Const BCM_SETSHIELD As Int32 = &H160C&
    End Class
    Private Shared Sub AddShield(ByVal button As Button)
        ' Setting the FlatStyle to System prevents bad painting/display of the UAC icon that Vista shows on buttons that invoke elevation when clicked by the user.
        button.FlatStyle = FlatStyle.System

        ' Add the shield to the button.
        Win32.SendMessage(button.Handle, Win32.BCM_SETSHIELD, 0, 1)
    End Sub
    ''' <summary>
    ''' True when the current Windows user is in the built-in Administrators role.
    ''' </summary>
    Public Function IsAdmin() As Boolean
        Return My.User.IsInRole(BuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Runs after the form first appears. If the key is missing under ClassesRoot, a key is created
    ''' under CurrentUser with FR and LR both set to today, and no registration check follows.
    ''' Otherwise FR is filled only when empty and LR is updated on every showing.
    ''' </summary>
    Private Sub frmTrialversion_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim strRegKeyClassID As String = "4ea89f5b-f9ea-4d07-b7d4-683c3f37cdef"
        'Prüfen ob der Eintrag in der Registry existiert.
        Dim ClssIDKey As Microsoft.Win32.RegistryKey  'Variable für den Key
        ClssIDKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(strRegKeyClassID, True)  'Key öffnen
        If ClssIDKey Is Nothing Then  'Key ist nicht vorhanden

            Dim RegKey As Microsoft.Win32.RegistryKey  'Variable für den Key
            RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(strRegKeyClassID)  'Key erstellen

            RegKey.SetValue("FR", Today)
            RegKey.SetValue("LR", Today)

        Else
            If ClssIDKey.GetValue("FR") = "" Then
                ClssIDKey.SetValue("FR", Today)
            End If
            ClssIDKey.SetValue("LR", Today)
            MyProtection.FirstRun = ClssIDKey.GetValue("FR")
            MyProtection.LastRun = ClssIDKey.GetValue("LR")
            ' A registry read error only shows a message, and PassRegistration is still checked
            ' afterwards.
            Try
                Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\MelraRo\HOAI-HonorarXLA 3.0")
                If Not (RegKey Is Nothing) Then
                    MyProtection.ActivationKey = RegKey.GetValue("RegKey")
                    RegKey.Close()
                End If
            Catch ex As Exception
                MsgBox("Fehler bei Lizenzüberprüfung")
            End Try
            ClssIDKey.Close()
            ' Closing here ends the dialog when the protection object reports that registration
            ' fails.
            If Not MyProtection.PassRegistration Then
                Me.Close()
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Focus moves on at five characters; together with enableOK's total of 20, this gives four
    ''' blocks of five.
    ''' </summary>
    Private Sub txtRegCodePart1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRegCodePart1.TextChanged
        If Len(txtRegCodePart1.Text) = 5 Then
            txtRegCodePart2.Focus()
        End If
        enableOK()
    End Sub

    Private Sub txtRegCodePart2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRegCodePart2.TextChanged
        If Len(txtRegCodePart2.Text) = 5 Then
            txtRegCodePart3.Focus()
        End If
        enableOK()
    End Sub

    Private Sub txtRegCodePart3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRegCodePart3.TextChanged
        If Len(txtRegCodePart3.Text) = 5 Then
            txtRegCodePart4.Focus()
        End If
        enableOK()
    End Sub

    Private Sub txtRegCodePart4_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRegCodePart4.TextChanged
        If Len(txtRegCodePart4.Text) = 5 Then
            OK_Button.Focus()
        End If
        enableOK()
    End Sub

    ''' <summary>
    ''' The form closes whether or not Register throws.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            MyProtection.Register()
        Catch ex As Exception
            MsgBox("Fehler bei der Registrierung", MsgBoxStyle.Exclamation, "HOAI-HonorarXLA")
        End Try
        Me.Close()
    End Sub

    ''' <summary>
    ''' An unregistered key is cleared so an abandoned entry is not left in the shared object.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        If Not MyProtection.IsRegistered Then
            MyProtection.ActivationKey = ""
        End If
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
        txtRegCodePart1.Text = ""
        txtRegCodePart2.Text = ""
        txtRegCodePart3.Text = ""
        txtRegCodePart4.Text = ""
    End Sub

    Private Sub LinkLabel1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkLabel1.Click
        Try
            System.Diagnostics.Process.Start("http://www.melraro.de")
        Catch ex As Exception
            MessageBox.Show("Fehler beim öffnen der Website")
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the boxes raises TextChanged and enableOK, which resets ActivationKey when the user
    ''' is unregistered.
    ''' </summary>
    Private Sub frmTrialversion_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        txtRegCodePart1.Text = ""
        txtRegCodePart2.Text = ""
        txtRegCodePart3.Text = ""
        txtRegCodePart4.Text = ""
    End Sub

    ''' <summary>
    ''' enableOK checks only the total length. Lengths 6+4+5+5 (20) reach validation, while 5+5+5+4
    ''' (19) clear the key and disable OK. A code is kept in ActivationKey only when
    ''' RegistrationValid is true.
    ''' </summary>
    Sub enableOK()
        If MyProtection.IsRegistered Then
            OK_Button.Enabled = False
        ElseIf Len(txtRegCodePart1.Text) + Len(txtRegCodePart2.Text) + Len(txtRegCodePart3.Text) + Len(txtRegCodePart4.Text) = 20 Then
            MyProtection.ActivationKey = txtRegCodePart1.Text & txtRegCodePart2.Text & txtRegCodePart3.Text & txtRegCodePart4.Text
            If MyProtection.RegistrationValid Then
                OK_Button.Enabled = True
            Else
                OK_Button.Enabled = False
                MyProtection.ActivationKey = ""
            End If
        Else
            OK_Button.Enabled = False
            MyProtection.ActivationKey = ""
        End If
    End Sub

End Class
