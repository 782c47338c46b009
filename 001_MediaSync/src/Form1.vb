' Syncs MP3 files from an FTP server into a local audio folder, one level of server subfolders
' deep, and deletes local files and folders that the server listing does not account for.
' SyncStart_Click checks the folder and the connection, clears state and calls
' DownloadFtpDirectory on the UI thread. That method lists the root, creates each server folder
' locally and hands it to do_files, which downloads missing MP3s and those whose size differs.
' Both methods record the local paths they keep in server_files and server_folders, and the
' cleanup at the end of DownloadFtpDirectory reads those lists. Cancelling works through the
' shared keep_running flag, which a second click of the same button can clear because the sync
' calls Application.DoEvents.
Imports System.IO
Imports System.Net

Public Class Form1


    ''' <summary>
    ''' These counters are reset to zero at every start, and the updated and deleted-file counts go
    ''' into the closing message box.
    ''' </summary>
    Dim number_of_folders_deleted As Integer = 0
    Dim number_of_files_deleted As Integer = 0
    Dim number_of_updated_files As Integer = 0

    ''' <summary>
    ''' One credential object is passed to every FTP request of a sync: the listings, the size
    ''' queries and the downloads.
    ''' </summary>
    Dim credentials As System.Net.NetworkCredential = New System.Net.NetworkCredential("YOUR_FTP_USER", "YOUR_FTP_PASSWORD")

    ''' <summary>
    ''' This flag is cleared by a cancel click or by StopOnListingError, and both sync methods check
    ''' it between steps. Once it is false, the loops stop at their next check and the delete pass
    ''' is skipped.
    ''' </summary>
    Dim keep_running As Boolean = True

    ''' <summary>
    ''' These lists hold the local paths that the server listing accounted for in this sync, and
    ''' they are cleared at each start. The delete pass removes every local file or folder that is
    ''' not in them.
    ''' </summary>
    Dim server_files As New List(Of String)
    Dim server_folders As New List(Of String)

    ''' <summary>
    ''' Lists the server root in long format, mirrors each qualifying folder through do_files, then
    ''' deletes whatever was not recorded unless the sync was stopped, resets the UI and reports the
    ''' counts. It runs on the UI thread, so it returns only when the whole sync is over.
    ''' </summary>
    Public Sub DownloadFtpDirectory(url As String, credentials As NetworkCredential, localPath As String)

        If keep_running = True Then
            Dim request As FtpWebRequest

            request = CType(WebRequest.Create(url), FtpWebRequest)
            ' ListDirectoryDetails returns Unix-style long lines whose first character tells a
            ' folder from a file, which the name-only listing used in do_files cannot do.
            request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            request.Credentials = credentials

            Dim lines = New List(Of String)()

            Try
                Using response = CType(request.GetResponse(), FtpWebResponse)
                    Using responseStream = response.GetResponseStream()
                        Using reader = New StreamReader(responseStream)
                            While Not reader.EndOfStream
                                lines.Add(reader.ReadLine())
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' After a listing failure, lines stays empty and keep_running is false, so the
                ' loop does nothing, the cleanup is skipped and the cancelled message is shown.
                StopOnListingError(url)
            End Try

            ' The bar counts every listing line, including a "total" line and any entries that are
            ' skipped.
            ProgressBar2.Maximum = lines.Count

            Dim c = 0
            For Each line As String In lines

                ' DoEvents lets the form handle a pending Cancel click, and that is how
                ' keep_running can change during this loop.
                Application.DoEvents()

                If Not keep_running Then Exit For

                c = c + 1
                ProgressBar2.Value = c
                Application.DoEvents()

                ' A Unix-style LIST line has permissions, links, owner, group, size, month, day,
                ' time or year, then the name. Limiting the split to 9 parts keeps a name with
                ' spaces whole in data(8), e.g. "My Album" stays one entry. A line with fewer parts
                ' names no entry: a "total" line is passed over, and any other, as in a DOS-style
                ' listing, stops the sync before its cleanup would delete what the server holds.
                Dim data As String() = line.Split(New Char() {" "c}, 9, StringSplitOptions.RemoveEmptyEntries)
                If data.Length < 9 Then
                    If data.Length > 0 AndAlso data(0) <> "total" Then StopOnListingError(url)
                    Continue For
                End If
                Dim name = data(8)
                Dim type = data(0)

                Dim localFilePath = Path.Combine(localPath, name)

                ' Only folder entries are followed. A file at the server root is never recorded,
                ' so a local file placed directly in the audio folder is removed by the delete
                ' pass.
                If type(0) = "d" Then

                    ' Folder names that contain a dot, including "." and "..", are passed over,
                    ' and IsInsideFolder rejects any name that would resolve outside localPath.
                    ' Such a folder is neither created nor recorded, so its local copy is deleted.
                    If name.Contains(".") = False AndAlso IsInsideFolder(localPath, localFilePath) Then

                        Label2.Text = "Syncing Folder: " & name
                        Application.DoEvents()

                        ' Recording the folder keeps it through the delete pass. The path must be
                        ' spelled exactly as Directory.GetDirectories returns it, because the
                        ' match is exact.
                        server_folders.Add(localFilePath)

                        If Not Directory.Exists(localFilePath) Then
                            Directory.CreateDirectory(localFilePath)
                        End If

                        ' do_files joins localPath and a file name by plain concatenation, so
                        ' localPath must end with the platform's directory separator.
                        do_files(url & "/" & name & "/", credentials, localFilePath & Path.DirectorySeparatorChar)

                        Application.DoEvents()

                        If Not keep_running Then
                            Exit For
                        End If

                        Application.DoEvents()


                    End If

                End If

            Next
        End If

        ' Deletion runs only after an uninterrupted sync, so a cancel or a listing error leaves
        ' every local file in place.
        If keep_running = True Then

            ' remove files
            Dim array_local_files As String() = Directory.GetFiles(localPath, "*.*", SearchOption.AllDirectories)

            For Each array_local_file As String In array_local_files

                ' List.Contains compares strings exactly and case-sensitively, so a recorded path
                ' that differs from the on-disk name only in letter case does not protect that
                ' file.
                If server_files.Contains(array_local_file) = False Then
                    Try

                        ' A file that cannot be deleted is left in place and not counted, and the
                        ' empty Catch lets the pass continue.
                        File.Delete(array_local_file)
                        number_of_files_deleted = number_of_files_deleted + 1

                    Catch ex As Exception
                    End Try
                End If
            Next

            ' remove folders
            Dim array_local_folders As String() = Directory.GetDirectories(localPath, "*.*", SearchOption.AllDirectories)

            ' Folders below the first level are never recorded, so they are deleted with their
            ' contents. GetDirectories returns its whole list up front, so once a parent is
            ' removed its children fail to delete and the empty Catch passes over them.
            For Each array_local_folder As String In array_local_folders
                If server_folders.Contains(array_local_folder) = False Then
                    Try
                        Directory.Delete(array_local_folder, True)
                        number_of_folders_deleted = number_of_folders_deleted + 1
                    Catch ex As Exception
                    End Try
                End If

            Next

        End If

        ' end of deleting files.


        SyncStart.Enabled = True
        ' This reset runs after a finish, a cancel or a listing error alike. It re-enables
        ' SyncStart, which the cancel branch disabled while the sync unwound.
        SyncStart.Text = "Start Sync"
        Button1.Enabled = True
        Label2.Visible = False
        syncstatus.Text = ""
        ProgressBar2.Visible = False
        ProgressBar1.Visible = False
        ProgressBar3.Visible = False

        Me.Text = "Media Sync"
        Application.DoEvents()

        ' If keep_running is still true, the delete pass ran. The deleted-file line appears only
        ' when at least one file was removed.
        If keep_running = True Then
            If number_of_files_deleted > 0 Then
                MsgBox("Sync Completed!" & vbNewLine & vbNewLine & number_of_updated_files & " files updated" & vbNewLine & number_of_files_deleted & " local files deleted", MsgBoxStyle.Information, "Media Sync")
            Else
                MsgBox("Sync Completed!" & vbNewLine & vbNewLine & number_of_updated_files & " files updated", MsgBoxStyle.Information, "Media Sync")
            End If
        Else
            MsgBox("Sync Cancelled!" & vbNewLine & vbNewLine & number_of_updated_files & " files updated", MsgBoxStyle.Information, "Media Sync")
        End If

    End Sub

    ''' <summary>
    ''' Mirrors one server folder. It lists the folder's names, and for each name containing ".mp3"
    ''' it records the local path, then downloads the file when it is missing, or compares sizes and
    ''' downloads it again when they differ. Both url and localPath must end with a separator, as
    ''' DownloadFtpDirectory passes them, because local paths are built by plain concatenation.
    ''' </summary>
    Private Sub do_files(url As String, credentials As NetworkCredential, localPath As String)

        Application.DoEvents()
        If Not keep_running Then
            Exit Sub
        End If
        Application.DoEvents()

        Dim request As FtpWebRequest

        request = CType(WebRequest.Create(url), FtpWebRequest)
        request.Credentials = credentials
        ' ListDirectory returns bare names, one per line, and the code below joins them to url and
        ' localPath.
        request.Method = WebRequestMethods.Ftp.ListDirectory

        Dim remote_files = New List(Of String)()

        Try
            Using response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())

                    Dim line = reader.ReadLine()

                    ' Reading stops at the end of the stream, where ReadLine returns Nothing, or
                    ' at the first blank line.
                    While Not String.IsNullOrEmpty(line)

                        remote_files.Add(line)
                        line = reader.ReadLine()

                    End While

                End Using
            End Using
        Catch ex As Exception
            ' A failed listing leaves remote_files empty and stops the sync, so the check below
            ' exits at once.
            StopOnListingError(url)
        End Try

        ProgressBar1.Maximum = remote_files.Count

        If Not keep_running Then
            Exit Sub
        End If

        For i As Integer = 0 To remote_files.Count - 1

            ' The test is a case-insensitive substring match, so "Song.MP3" and "a.mp3.bak" both
            ' pass. Other names are ignored, and because they are never recorded, their local
            ' copies are later deleted.
            If remote_files.Item(i).ToLower.Contains(".mp3") Then

                ' A name such as "..\x.mp3" that resolves outside this folder is skipped without
                ' being recorded.
                If Not IsInsideFolder(localPath, localPath & remote_files.Item(i)) Then
                    Continue For
                End If

                Application.DoEvents()
                If Not keep_running Then
                    Exit Sub
                End If
                Application.DoEvents()

                ' The path is recorded before the download, so a file whose download fails or is
                ' cut short stays on disk through the delete pass, and the next sync's size check
                ' fetches it again.
                server_files.Add(localPath & remote_files.Item(i))

                If Not File.Exists(localPath & remote_files.Item(i)) Then

                    Application.DoEvents()
                    If Not keep_running Then
                        Exit Sub
                    End If
                    Application.DoEvents()

                    ' ProgressBar1 advances only for MP3 entries, so it may stop short of its
                    ' maximum, which counts every name.
                    ProgressBar1.Value = i + 1
                    Dim fileUrl As String = ""

                    If url.EndsWith("/") Then
                        fileUrl = url & remote_files.Item(i)
                    Else
                        fileUrl = url & "/" & remote_files.Item(i)
                    End If

                    Dim localFilePath = localPath & remote_files.Item(i)

                    syncstatus.Text = "Downloading:" & vbNewLine & remote_files.Item(i)
                    Application.DoEvents()

                    Dim request_temp As FtpWebRequest

                    request_temp = CType(WebRequest.Create(fileUrl), FtpWebRequest)
                    request_temp.Credentials = credentials
                    ' The size query only sets the per-file progress maximum. If it fails, the
                    ' file is skipped after a beep and a pause, and no download is tried.
                    request_temp.Method = WebRequestMethods.Ftp.GetFileSize

                    Dim response_temp As FtpWebResponse

                    Dim size As Long

                    Try
                        response_temp = CType(request_temp.GetResponse(), FtpWebResponse)

                    Catch ex As Exception
                        syncstatus.Text = "Cannot Download:" & vbNewLine & remote_files.Item(i)
                        System.Media.SystemSounds.Beep.Play()
                        Application.DoEvents()
                        ' Sleeping on the UI thread freezes the form for three seconds, so the
                        ' message painted by the DoEvents call above stays readable.
                        Threading.Thread.Sleep(3000)
                        Continue For
                    End Try
                    size = response_temp.ContentLength
                    response_temp.Close()

                    ProgressBar3.Maximum = size

                    Dim request_dl As FtpWebRequest

                    request_dl = CType(WebRequest.Create(fileUrl), FtpWebRequest)
                    request_dl.Credentials = credentials
                    ' A value of -1 is Timeout.Infinite, so the request timeout never aborts a
                    ' slow transfer.
                    request_dl.Timeout = -1

                    ' Names containing .dat, .tbq or .txt are fetched in FTP ASCII mode, which
                    ' allows line endings to be converted, and all other names transfer byte for
                    ' byte.
                    If remote_files.Item(i).ToLower.Contains(".dat") Or remote_files.Item(i).ToLower.Contains(".tbq") Or remote_files.Item(i).ToLower.Contains(".txt") Then
                        request_dl.UseBinary = False
                    Else
                        request_dl.UseBinary = True
                    End If

                    request_dl.UsePassive = True
                    ' With no proxy set, the request connects straight to the FTP server.
                    request_dl.Proxy = Nothing
                    request_dl.Method = WebRequestMethods.Ftp.DownloadFile

                    ProgressBar3.Value = 0

                    Try
                        Using response_dl = CType(request_dl.GetResponse(), FtpWebResponse)
                            Using responseStream = response_dl.GetResponseStream()
                                Using fileStream = File.Create(localFilePath)
                                    ' VB array bounds are upper indexes, so Byte(10239) gives a
                                    ' 10,240-byte buffer.
                                    Dim buffer = New Byte(10239) {}
                                    Dim read = 0

                                    Do

                                        Application.DoEvents()
                                        ' On cancel, the loop ends with the bytes read so far and
                                        ' the Using blocks close the partial file. Its size then
                                        ' differs from the server's, so the next sync downloads it
                                        ' again.
                                        If Not keep_running Then
                                            Exit Do
                                        End If
                                        Application.DoEvents()

                                        read = responseStream.Read(buffer, 0, buffer.Length)

                                        If read > 0 Then

                                            fileStream.Write(buffer, 0, read)
                                            ' Position is the number of bytes written so far, so
                                            ' the bar tracks this file against the size queried
                                            ' above.
                                            ProgressBar3.Value = fileStream.Position
                                            Application.DoEvents()

                                        End If

                                    Loop While read > 0

                                    ' The bar is filled to its maximum when the stream ends, in
                                    ' case the written length and the queried size differ.
                                    ProgressBar3.Value = ProgressBar3.Maximum

                                End Using
                            End Using
                        End Using

                    Catch ex As Exception
                        syncstatus.Text = "Cannot Download:" & vbNewLine & remote_files.Item(i)
                        System.Media.SystemSounds.Beep.Play()
                        Application.DoEvents()
                        Threading.Thread.Sleep(3000)
                        Continue For
                    End Try

                    ' Execution gets here when a download's stream ended without an exception. A
                    ' download stopped by cancel also arrives here before the check below exits.
                    number_of_updated_files = number_of_updated_files + 1

                    Application.DoEvents()
                    If Not keep_running Then
                        Exit Sub
                    End If
                    Application.DoEvents()

                Else

                    ProgressBar1.Value = i + 1
                    syncstatus.Text = "Checking existing file:" & vbNewLine & remote_files.Item(i)
                    Application.DoEvents()

                    ' This builds the same URL as fileUrl below: the slash is added only when url
                    ' lacks one.
                    Dim urlz = url & "/" & remote_files.Item(i)
                    If url.EndsWith("/") Then
                        urlz = url & remote_files.Item(i)
                    End If
                    ' The result is -1 when the size query fails.
                    Dim remote_size = ReturnRemoteFileSize(urlz, credentials)

                    Dim local_s As New IO.FileInfo(localPath & remote_files.Item(i))
                    Dim local_size As Long

                    If Not keep_running Then
                        Exit Sub
                    End If

                    local_size = local_s.Length

                    ' A remote size of -1 never equals a local length, so an unreadable remote
                    ' size leads to the download path, where a second size query decides whether
                    ' to skip. For example, a local file of 4,000,000 bytes against a remote one
                    ' of 4,100,000 is replaced, while equal sizes leave the file untouched even if
                    ' the contents differ.
                    If Not (remote_size = local_size) Then

                        Application.DoEvents()
                        If Not keep_running Then
                            Exit Sub
                        End If
                        Application.DoEvents()

                        ProgressBar1.Value = i + 1

                        syncstatus.Text = "Downloading:" & vbNewLine & remote_files.Item(i)
                        Application.DoEvents()

                        Dim fileUrl As String = ""

                        If url.EndsWith("/") Then
                            fileUrl = url & remote_files.Item(i)
                        Else
                            fileUrl = url & "/" & remote_files.Item(i)
                        End If

                        Dim localFilePath = localPath & remote_files.Item(i)

                        ' The steps below repeat the missing-file download above: a size query for
                        ' the bar, then a fresh request and a 10,240-byte copy loop into a file
                        ' that File.Create starts empty.
                        Dim request_temp As FtpWebRequest

                        request_temp = CType(WebRequest.Create(fileUrl), FtpWebRequest)
                        request_temp.Credentials = credentials
                        request_temp.Method = WebRequestMethods.Ftp.GetFileSize

                        Dim response_temp As FtpWebResponse

                        Dim size As Long

                        Try
                            response_temp = CType(request_temp.GetResponse(), FtpWebResponse)

                        Catch ex As Exception
                            syncstatus.Text = "Cannot Download:" & vbNewLine & remote_files.Item(i)
                            System.Media.SystemSounds.Beep.Play()
                            Application.DoEvents()
                            Threading.Thread.Sleep(3000)
                            Continue For
                        End Try
                        size = response_temp.ContentLength
                        response_temp.Close()

                        ProgressBar3.Maximum = size

                        Dim request_dl As FtpWebRequest

                        request_dl = CType(WebRequest.Create(fileUrl), FtpWebRequest)
                        request_dl.Credentials = credentials
                        request_dl.Timeout = -1

                        If remote_files.Item(i).ToLower.Contains(".dat") Or remote_files.Item(i).ToLower.Contains(".tbq") Or remote_files.Item(i).ToLower.Contains(".txt") Then
                            request_dl.UseBinary = False
                        Else
                            request_dl.UseBinary = True
                        End If

                        request_dl.UsePassive = True
                        request_dl.Proxy = Nothing
                        request_dl.Method = WebRequestMethods.Ftp.DownloadFile

                        ProgressBar3.Value = 0

                        Try
                            Using response_dl = CType(request_dl.GetResponse(), FtpWebResponse)
                                Using responseStream = response_dl.GetResponseStream()
                                    Using fileStream = File.Create(localFilePath)
                                        Dim buffer = New Byte(10239) {}
                                        Dim read = 0

                                        Do

                                            Application.DoEvents()
                                            If Not keep_running Then
                                                Exit Do
                                            End If
                                            Application.DoEvents()

                                            read = responseStream.Read(buffer, 0, buffer.Length)

                                            If read > 0 Then

                                                fileStream.Write(buffer, 0, read)
                                                ProgressBar3.Value = fileStream.Position
                                                Application.DoEvents()

                                            End If

                                        Loop While read > 0

                                        ProgressBar3.Value = ProgressBar3.Maximum

                                    End Using
                                End Using
                            End Using

                        Catch ex As Exception
                            syncstatus.Text = "Cannot Download:" & vbNewLine & remote_files.Item(i)
                            System.Media.SystemSounds.Beep.Play()
                            Application.DoEvents()
                            Threading.Thread.Sleep(3000)
                            Continue For
                        End Try

                        number_of_updated_files = number_of_updated_files + 1

                        Application.DoEvents()
                        If Not keep_running Then
                            Exit Sub
                        End If
                        Application.DoEvents()

                    End If

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' A folder that cannot be listed ends the sync as a cancel does, so the cleanup does not delete
    ''' local files that its listing would have kept.
    ''' </summary>
    Private Sub StopOnListingError(url As String)
        ' DoEvents paints the message before the three-second pause on the UI thread.
        syncstatus.Text = "Cannot List Folder:" & vbNewLine & url
        System.Media.SystemSounds.Beep.Play()
        Application.DoEvents()
        Threading.Thread.Sleep(3000)
        keep_running = False
    End Sub

    ''' <summary>
    ''' Sends a GetFileSize request and returns its ContentLength, or -1 when the request throws,
    ''' which callers treat as a size mismatch.
    ''' </summary>
    Private Function ReturnRemoteFileSize(uri As String, cred As NetworkCredential) As Long
        Dim size As Long = 0
        Try
            Dim request As System.Net.FtpWebRequest = DirectCast(WebRequest.Create(uri), FtpWebRequest)
            With request
                .Credentials = cred
                .Method = WebRequestMethods.Ftp.GetFileSize
                Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                    size = response.ContentLength
                End Using
            End With
        Catch ex As Exception
            size = -1
        End Try


        Return size
    End Function

    ''' <summary>
    ''' Returns True only when candidate, after ".." and relative parts are resolved, lies strictly
    ''' below folder. The base gets exactly one trailing separator, so "C:\Music" does not match
    ''' "C:\Music2\a.mp3", and the folder itself does not count as inside.
    ''' </summary>
    Private Function IsInsideFolder(folder As String, candidate As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(candidate)
            ' The comparison is ordinal and ignores case. For example, with folder "C:\Music", the
            ' candidate "C:\Music\..\Other\a.mp3" resolves to "C:\Other\a.mp3" and fails.
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' A path that GetFullPath cannot resolve, such as one with invalid characters, counts
            ' as outside.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The button text serves as the sync state. A click during a sync reaches this handler through
    ''' a DoEvents call inside the running sync, sees "Cancel Sync" and only clears keep_running,
    ''' and the outer call then unwinds the sync.
    ''' </summary>
    Private Sub SyncStart_Click(sender As Object, e As EventArgs) Handles SyncStart.Click

        If SyncStart.Text = "Start Sync" Then

            keep_running = True

            ' These checks come before anything changes, so a failure here leaves the form idle.
            If Directory.Exists(My.Settings.audio_folder) = False Then
                MsgBox("Invalid local audio folder, press the Open / Change button to select or create a folder!", MsgBoxStyle.Information, "Media Sync")
                Exit Sub
            End If

            If CheckForInternetConnection() = False Then
                MsgBox("No Internet Connection!", MsgBoxStyle.Information, "Media Sync")
                Exit Sub
            End If

            ' Button1 is disabled so the audio folder cannot be changed or unlinked while it is
            ' being synced.
            Button1.Enabled = False

            ' Clearing the lists keeps paths recorded by an earlier, possibly cancelled, sync from
            ' sparing files in this one.
            server_files.Clear()
            server_folders.Clear()

            syncstatus.Visible = True
            SyncStart.Text = "Cancel Sync"
            ProgressBar1.Value = 0
            ProgressBar1.Visible = True
            ProgressBar2.Visible = True
            ProgressBar3.Visible = True
            Label1.Visible = True
            Label2.Visible = True
            syncstatus.Text = "Connection Established"
            Application.DoEvents()
            keep_running = True
            number_of_files_deleted = 0
            number_of_folders_deleted = 0
            number_of_updated_files = 0

            Button1.Focus()
            ' This call blocks until the sync finishes or is cancelled, and DownloadFtpDirectory
            ' itself restores the idle UI.
            DownloadFtpDirectory(My.Settings.ftp_url, credentials, My.Settings.audio_folder)

        ElseIf SyncStart.Text = "Cancel Sync" Then

            keep_running = False
            Application.DoEvents()
            ' The button stays disabled while the sync unwinds, so its "Start Sync" text cannot
            ' start a second sync inside the first. DownloadFtpDirectory re-enables it when it
            ' returns.
            SyncStart.Enabled = False
            SyncStart.Text = "Start Sync"
            syncstatus.Text = "Stopping please wait..."
            Me.Text = "Cancelling..."
            Button1.Enabled = True
            Application.DoEvents()

        End If


    End Sub

    ''' <summary>
    ''' Hides the controls and starts Timer1, whose first tick shows the working UI.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load

        Label3.Visible = False
        Label4.Visible = False
        SyncStart.Enabled = True
        syncstatus.Text = ""
        ProgressBar1.Value = 0
        ProgressBar2.Value = 0
        ProgressBar3.Value = 0

        SyncStart.Text = "Start Sync"
        Label1.Visible = False
        Label2.Visible = False
        syncstatus.Visible = False
        SyncStart.Visible = False
        Button1.Visible = False
        ProgressBar1.Visible = False
        ProgressBar2.Visible = False
        ProgressBar3.Visible = False

        Timer1.Start()

    End Sub

    ''' <summary>
    ''' Returns True if connection_check_url can be opened, without reading anything from it, and
    ''' returns False on any exception.
    ''' </summary>
    Public Shared Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead(My.Settings.connection_check_url)
                    Return True
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs once after load: it stops the timer, shows the controls and the folder path, and
    ''' deletes local files that have &amp; in their names.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        Timer1.Stop()

        SyncStart.Enabled = True

        Label1.Visible = True

        SyncStart.Visible = True
        Button1.Visible = True

        syncstatus.Text = ""
        ProgressBar1.Value = 0
        ProgressBar2.Value = 0
        ProgressBar1.Visible = False
        ProgressBar2.Visible = False
        SyncStart.Text = "Start Sync"
        Me.BackgroundImage = Nothing

        Label3.Visible = True

        If My.Settings.audio_folder = "" Then
            Label3.Text = "NO LOCAL AUDIO FOLDER SELECTED"
        Else
            Label3.Text = My.Settings.audio_folder
        End If

        Label4.Visible = True

        '    remove all files with & from them
        Dim search_folder = My.Settings.audio_folder
        ' Every file under the audio folder whose name contains & is deleted, with failures
        ' ignored. If the server still lists such an MP3, the next sync downloads it again.
        If Directory.Exists(search_folder) = True Then

            Dim files As String() = Directory.GetFiles(search_folder, "*.*", SearchOption.AllDirectories)

            For Each filex As String In files
                If Path.GetFileName(filex).Contains("&") Then
                    Try
                        File.Delete(filex)
                    Catch ex As Exception
                    End Try
                End If

            Next
        End If

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

    End Sub

    ''' <summary>
    ''' Both buttons are handled on MouseDown because the right button does not raise Click. A left
    ''' click opens the folder or picks one, and a right click unlinks it.
    ''' </summary>
    Private Sub Button1_MouseDown(sender As Object, e As MouseEventArgs) Handles Button1.MouseDown

        If e.Button = Windows.Forms.MouseButtons.Left Then

            If Directory.Exists(My.Settings.audio_folder) = True Then
                ' Process.Start with a folder path opens that folder in the Windows shell.
                System.Diagnostics.Process.Start(My.Settings.audio_folder)
            Else

                Dim fbd As New FolderBrowserDialog
                fbd.Description = "Select Audio Folder"
                fbd.ShowNewFolderButton = True

                If fbd.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' The choice is saved at once, so later starts and syncs use it.
                    My.Settings.audio_folder = fbd.SelectedPath
                    My.Settings.Save()
                    Label3.Text = My.Settings.audio_folder
                    System.Diagnostics.Process.Start(My.Settings.audio_folder)

                End If
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then

            Dim answer As Integer
            answer = MessageBox.Show("Do you wish to unlink the current audio folder?", "Deselect Current Audio Folder", MessageBoxButtons.YesNo)

            ' MessageBox.Show returns a DialogResult whose Yes and No values equal vbYes and vbNo,
            ' so the Integer comparison works.
            If answer = vbNo Then
                Exit Sub
            ElseIf answer = vbYes Then
                ' An empty setting fails Directory.Exists, so a sync is refused and the next left
                ' click opens the folder picker.
                My.Settings.audio_folder = ""
                My.Settings.Save()
                Label3.Text = "NO LOCAL AUDIO FOLDER SELECTED"
                MsgBox("Folder unlinked. Press Open button to reselect a folder.", MsgBoxStyle.Information, "Completed")

            End If

        End If

    End Sub
End Class
