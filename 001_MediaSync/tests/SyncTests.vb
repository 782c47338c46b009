''' <summary>
''' Start Sync against the FTP server of stubs/ and a page on 127.0.0.1, both started by the test
''' command, with stubs/MediaSync.exe.config pointing the settings at them.
''' </summary>
Public Class SyncTests
    Implements IDisposable

    ''' <summary>
    ''' The stub FTP server's audio folder on disk, read directly to compare downloads with their
    ''' sources and changed during a test to add or remove server folders.
    ''' </summary>
    Private ReadOnly ServerFolder As String = Path.Combine(FindStubs(), "ftp", "public_html", "audio")
    ''' <summary>
    ''' xunit builds a new instance for each test, so every test gets its own empty random folder,
    ''' which Dispose deletes.
    ''' </summary>
    Private ReadOnly LocalFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' Created before the form, so its timer is already answering message boxes when the form opens
    ''' any.
    ''' </summary>
    Private ReadOnly Driver As New FormDriver
    Private ReadOnly Form As Form1

    Public Sub New()
        ' Set before StartForm because the form reads the audio folder as it starts.
        My.Settings.audio_folder = LocalFolder
        Form = FormDriver.StartForm()
    End Sub

    Private Shared Function FindStubs() As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(folder, "stubs"))
            ' BaseDirectory ends with a separator, and GetDirectoryName("a/b/") returns "a/b", so
            ' without TrimEnd the first step would not move up a level.
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Path.Combine(folder, "stubs")
    End Function

    ''' <summary>
    ''' Local("Sea", "waves.mp3") gives LocalFolder/Sea/waves.mp3.
    ''' </summary>
    Private Function Local(ParamArray names As String()) As String
        Return Path.Combine({LocalFolder}.Concat(names).ToArray())
    End Function

    Private Sub Write(text As String, ParamArray names As String())
        ' Parent folders are created first, so Write can place a file in a folder that does not
        ' exist yet.
        Directory.CreateDirectory(Path.GetDirectoryName(Local(names)))
        File.WriteAllText(Local(names), text)
    End Sub

    <Fact>
    Public Sub SyncMirrorsTheServerFoldersAndASecondSyncUpdatesNothing()
        ' Same length as the server's waves.mp3 but different content; the test expects it
        ' unchanged afterwards, so a file whose size matches is not downloaded again.
        Dim sameSize = New String("x"c, CInt(New FileInfo(Path.Combine(ServerFolder, "Sea", "waves.mp3")).Length))
        Write(sameSize, "Sea", "waves.mp3")
        ' Its content differs from the server's robin.mp3 and is expected to be replaced.
        Write("old", "Bird Songs", "robin.mp3")
        ' gone.mp3, Old Album/old.mp3 and root.mp3 have no counterpart on the server, which makes
        ' the three expected deletions.
        Write("x", "Bird Songs", "gone.mp3")
        Write("x", "Old Album", "old.mp3")
        Write("x", "root.mp3")

        ' PerformClick returns once the sync has ended and its closing message was answered. The
        ' server's folder listing starts with a "total" line, which has no name.
        Form.SyncStart.PerformClick()

        ' The four updates are robin.mp3, wren.mp3 and the two Rain files; waves.mp3 is not
        ' counted.
        Assert.Equal({"Sync Completed!" & vbNewLine & vbNewLine & "4 files updated" & vbNewLine & "3 local files deleted"}, Driver.Messages)
        Assert.Equal(sameSize, File.ReadAllText(Local("Sea", "waves.mp3")))
        For Each name In {"robin.mp3", "wren.mp3"}
            Assert.Equal(File.ReadAllText(Path.Combine(ServerFolder, "Bird Songs", name)), File.ReadAllText(Local("Bird Songs", name)))
        Next
        Assert.Equal({Local("Rain", "heavy rain.mp3"), Local("Rain", "light rain.mp3")}, Directory.GetFiles(Local("Rain")).OrderBy(Function(f) f))
        ' The Old Album folder disappears along with its only file.
        Assert.Equal({Local("Bird Songs"), Local("Rain"), Local("Sea")}, Directory.GetDirectories(LocalFolder).OrderBy(Function(f) f))
        Assert.Equal(5, Directory.GetFiles(LocalFolder, "*", SearchOption.AllDirectories).Length)
        Assert.True(Form.Button1.Enabled)

        ' With everything matching, the second sync updates nothing, and its message has no
        ' deleted line.
        Driver.Messages.Clear()
        Form.SyncStart.PerformClick()
        Assert.Equal({"Sync Completed!" & vbNewLine & vbNewLine & "0 files updated"}, Driver.Messages)
    End Sub

    <Fact>
    Public Sub CancelStopsTheSyncWithoutCleanup()
        Write("x", "root.mp3")
        Dim canceller As New Timer With {.Interval = 1}
        ' The timer ticks while the sync is still running inside PerformClick, and clicking
        ' SyncStart a second time cancels it.
        AddHandler canceller.Tick, Sub()
                                       If Form.syncstatus.Text.StartsWith("Downloading") Then
                                           canceller.Stop()
                                           Form.SyncStart.PerformClick()
                                       End If
                                   End Sub
        canceller.Start()

        Form.SyncStart.PerformClick()

        Assert.Single(Driver.Messages)
        Assert.StartsWith("Sync Cancelled!", Driver.Messages(0))
        Assert.True(File.Exists(Local("root.mp3")))
        ' root.mp3 plus however many downloads finished before the cancel took effect.
        Assert.InRange(Directory.GetFiles(LocalFolder, "*.mp3", SearchOption.AllDirectories).Length, 2, 4)
        Assert.Equal("Start Sync", Form.SyncStart.Text)
        Assert.True(Form.SyncStart.Enabled And Form.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub AServerFolderThatCannotBeListedStopsTheSyncWithoutCleanup()
        Write("x", "root.mp3")
        Dim syncUrl = My.Settings.ftp_url
        ' Restored in Finally so that later tests reach the real server even if the click throws.
        My.Settings("ftp_url") = syncUrl & "/missing"
        Try
            Form.SyncStart.PerformClick()
        Finally
            My.Settings("ftp_url") = syncUrl
        End Try

        ' A folder removed from the server after the listing that named it.
        Dim album = Directory.CreateDirectory(Path.Combine(ServerFolder, "Album")).FullName
        File.WriteAllText(Path.Combine(album, "song.mp3"), "x")
        Dim remover As New Timer With {.Interval = 1}
        AddHandler remover.Tick, Sub()
                                     ' Deletes the server folder once the form reports syncing it,
                                     ' so that folder can no longer be listed.
                                     If Form.Label2.Text = "Syncing Folder: Album" Then
                                         remover.Stop()
                                         Directory.Delete(album, True)
                                     End If
                                 End Sub
        remover.Start()
        Try
            Form.SyncStart.PerformClick()
        Finally
            remover.Dispose()
            If Directory.Exists(album) Then Directory.Delete(album, True)
        End Try

        ' Each failed run produces exactly one cancel message.
        Assert.Equal(2, Driver.Messages.Count)
        Assert.All(Driver.Messages, Sub(message) Assert.Equal("Sync Cancelled!" & vbNewLine & vbNewLine & "0 files updated", message))
        ' The Album folder is created locally before its listing fails, and root.mp3 survives
        ' because no cleanup runs.
        Assert.Equal({Local("Album"), Local("root.mp3")}, Directory.GetFileSystemEntries(LocalFolder).OrderBy(Function(f) f))
        Assert.True(Form.SyncStart.Enabled And Form.Button1.Enabled)
        Assert.Equal("Start Sync", Form.SyncStart.Text)
    End Sub

    <Fact>
    Public Sub AMissingLocalFolderStopsTheSync()
        My.Settings.audio_folder = Local("missing")
        Form.SyncStart.PerformClick()
        Assert.Equal({"Invalid local audio folder, press the Open / Change button to select or create a folder!"}, Driver.Messages)
        Assert.Equal("Start Sync", Form.SyncStart.Text)
    End Sub

    <Fact>
    Public Sub NoConnectionStopsTheSync()
        Dim checkUrl = My.Settings.connection_check_url
        ' Nothing listens on the discard port.
        My.Settings("connection_check_url") = "http://127.0.0.1:9/"
        Try
            Form.SyncStart.PerformClick()
        Finally
            My.Settings("connection_check_url") = checkUrl
        End Try
        Assert.Equal({"No Internet Connection!"}, Driver.Messages)
        ' The sync stops before anything is created locally.
        Assert.Empty(Directory.GetFileSystemEntries(LocalFolder))
    End Sub

    <Fact>
    Public Sub RightClickOnOpenChangeUnlinksTheFolder()
        ' Yes confirms the unlink question, and the following notice takes the same answer.
        Driver.Answer = DialogResult.Yes
        ' OnMouseDown is protected, so it is invoked through reflection to simulate a right-button
        ' press on the button.
        GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(Form.Button1, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})
        Assert.Equal({"Do you wish to unlink the current audio folder?", "Folder unlinked. Press Open button to reselect a folder."}, Driver.Messages)
        Assert.Equal("", My.Settings.audio_folder)
        Assert.Equal("NO LOCAL AUDIO FOLDER SELECTED", Form.Label3.Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form goes first, then the driver's timer, and only then is the local folder deleted.
        Form.Dispose()
        Driver.Dispose()
        Directory.Delete(LocalFolder, True)
    End Sub
End Class
