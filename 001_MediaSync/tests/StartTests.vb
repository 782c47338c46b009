''' <summary>
''' Shows Form1 against a temporary audio folder or against no saved folder, and checks what the
''' form displays. The first test seeds files whose names contain an ampersand, waits for the
''' delayed controls, and then checks the folder's remaining contents on disk.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub ControlsAppearAfterTheTimerAndNamesWithAmpersandAreRemoved()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Directory.CreateDirectory(Path.Combine(folder, "Album"))
        For Each name In {"a&b.mp3", "keep.mp3", Path.Combine("Album", "c&d.mp3"), Path.Combine("Album", "song.mp3")}
            File.WriteAllText(Path.Combine(folder, name), "x")
        Next
        ' The form reads this setting while it starts, so it is set before the form is created;
        ' Label3 later shows it back.
        My.Settings.audio_folder = folder

        Using form As New Form1
            form.Show()
            Application.DoEvents()
            Assert.False(form.SyncStart.Visible)
            Dim started = DateTime.Now
            Assert.True(FormDriver.PumpUntil(Function() form.SyncStart.Visible))
            ' The controls are hidden right after Show and appear only after a delay, which this
            ' range requires to be between two and ten seconds.
            Assert.InRange((DateTime.Now - started).TotalSeconds, 2, 10)
            Assert.True(form.Button1.Visible And form.Label1.Visible And form.Label3.Visible And form.Label4.Visible)
            Assert.Equal(folder, form.Label3.Text)
        End Using

        ' Ampersand names are removed in subfolders too: a&b.mp3 and Album/c&d.mp3 are gone, while
        ' keep.mp3 and Album/song.mp3 remain.
        Assert.Equal({Path.Combine(folder, "Album", "song.mp3"), Path.Combine(folder, "keep.mp3")},
                     Directory.GetFiles(folder, "*", SearchOption.AllDirectories).OrderBy(Function(f) f))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub NoSavedFolderIsShownAsSuch()
        My.Settings.audio_folder = ""
        Using form = FormDriver.StartForm()
            Assert.Equal("NO LOCAL AUDIO FOLDER SELECTED", form.Label3.Text)
        End Using
    End Sub
End Class
