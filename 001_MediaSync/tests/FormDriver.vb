<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 on the test's own thread as a person would: pumps its messages, and reads and
''' answers each message box that it opens (Mono's MessageBoxForm keeps its text in msgbox_text).
''' </summary>
Friend Class FormDriver
    Implements IDisposable

    Friend ReadOnly Messages As New List(Of String)
    Friend Answer As DialogResult = DialogResult.OK
    Private WithEvents Watcher As New Timer With {.Interval = 50}

    Friend Sub New()
        Watcher.Start()
    End Sub

    Private Sub Watcher_Tick(sender As Object, e As EventArgs) Handles Watcher.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            Dim text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If text IsNot Nothing AndAlso box.Visible Then
                Messages.Add(CStr(text.GetValue(box)))
                box.DialogResult = Answer
            End If
        Next
    End Sub

    ''' <summary>Pumps messages until done returns True; False after the time runs out.</summary>
    Friend Shared Function PumpUntil(done As Func(Of Boolean), Optional seconds As Integer = 15) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not done()
            If DateTime.Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>Shows a new Form1, as the program does at start, and waits for its controls.</summary>
    Friend Shared Function StartForm() As Form1
        Dim form As New Form1
        form.Show()
        Assert.True(PumpUntil(Function() form.SyncStart.Visible), "The controls did not appear.")
        Return form
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Watcher.Dispose()
    End Sub
End Class
