<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test support: each test starts and ends without the registry keys that the library reads and
''' writes, and runs calls that open modal forms through <see cref="CloseEach"/>.
''' </summary>
Public MustInherit Class RegistryTest
    Implements IDisposable

    Public Const ClassKey As String = "4ea89f5b-f9ea-4d07-b7d4-683c3f37cdef"
    Public Const ProductKey As String = "Software\MelraRo\HOAI-HonorarXLA 3.0"
    ''' <summary>A hex serial in range whose parts 2 to 4 do not follow from it.</summary>
    Public Const WrongCode As String = "20000ABCDEABCDEABCDE"

    Protected Sub New()
        RemoveKeys()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveKeys()
    End Sub

    Private Shared Sub RemoveKeys()
        Registry.CurrentUser.DeleteSubKeyTree(ClassKey, False)
        Registry.ClassesRoot.DeleteSubKeyTree(ClassKey, False)
        Registry.LocalMachine.DeleteSubKeyTree("Software\MelraRo", False)
    End Sub

    ''' <summary>
    ''' Runs the call while a timer, ticking inside the modal loops that it opens, hands each new
    ''' form to <paramref name="use"/>, then closes it (through its Cancel button where it has one).
    ''' Returns "caption|message" of each form; the forms are disposed at the end.
    ''' </summary>
    Protected Shared Function CloseEach(ByVal action As Action, Optional ByVal use As Action(Of Form) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim closed As New List(Of Form)
        Dim before As Integer = Application.OpenForms.Count
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    If Application.OpenForms.Count = before Then Exit Sub
                    Dim f As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                    Dim message = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    seen.Add(f.Text & "|" & If(message Is Nothing, "", message.GetValue(f)))
                    closed.Add(f)
                    If use IsNot Nothing Then use(f)
                    If f.CancelButton Is Nothing Then f.Close() Else f.CancelButton.PerformClick()
                End Sub
            timer.Start()
            action()
        End Using
        closed.ForEach(Sub(f) f.Dispose())
        Return seen
    End Function
End Class
