Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net

Class MainWindow

    ''' <summary>
    ''' Base address for the manifest (files.json), the logo (image.png) and the downloads, which
    ''' are fetched from its Files/ subfolder.
    ''' </summary>
    Private parentURL As String
    Private publicKey As String
    Private basePath As String
    ''' <summary>
    ''' Manifest deserialized from files.json. Its v_files list drives the comparison, and
    ''' v_executable, v_name and v_version choose the welcome text and whether the installer flow is
    ''' used.
    ''' </summary>
    Private data As UpdateData
    ''' <summary>
    ''' Index into filesToDo of the file currently downloading. It also names that file's temp file
    ''' (tmpN.tmp) and is advanced only in Client_DownloadFileCompleted.
    ''' </summary>
    Private actFile As Int32 = 0
    ''' <summary>
    ''' Sum of v_size over the queued files. alrBytes collects the sizes of finished downloads, and
    ''' lastFileBytes keeps the current download's reported total until completion adds it to
    ''' alrBytes.
    ''' </summary>
    Private totalBytes As Int64 = 0
    Private alrBytes As Int64 = 0
    Private lastFileBytes As Int64 = 0

    ''' <summary>
    ''' Filled by the background check task and then read by the download chain. The position of
    ''' each entry decides its temp file number.
    ''' </summary>
    Dim filesToDo As New List(Of DownloadFile)


    ''' <summary>
    ''' Set only when a file that does not exist locally has a name containing data.v_executable. In
    ''' that case the chain waits for Button_Click instead of starting at once.
    ''' </summary>
    Dim installer As Boolean = False
    Dim startTelemetry As Boolean = False
    Private startNotificator As Boolean = False


    ''' <summary>
    ''' Declared WithEvents so the Handles clauses receive its events. The one client downloads one
    ''' file at a time, and each download is started from the previous one's completion.
    ''' </summary>
    Private WithEvents Client As New WebClient

    ''' <summary>
    ''' Set when a download or verification fails, so NextFile returns without starting another
    ''' download.
    ''' </summary>
    Private stopp As Boolean = False
    ''' <summary>
    ''' One thread per finished download. NextFile joins them all before reporting success.
    ''' </summary>
    Dim moveThreads As New List(Of Thread)
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Try
            Me.Height = 216
            pb_progress.IsIndeterminate = True

            LBL_header.Text = "Bitte warten, Dateien werden abgeglichen ..."

            basePath = AppDomain.CurrentDomain.BaseDirectory

            parentURL = "https://updates.example/Updates/FreyfurtBeta/"

            ' Network access and hashing run off the UI thread, so every control change inside
            ' this task goes through Dispatcher.Invoke.
            Task.Run(Sub()
                         Try
                             data = JSONSerializer(Of UpdateData).DeSerialize(Client.DownloadString(parentURL & "files.json"))

                             ' A logo that cannot be loaded is ignored, so it does not abort the
                             ' update.
                             Try
                                 Dispatcher.Invoke(Sub()
                                                       IMG_logo.Source = New Imaging.BitmapImage(New Uri(parentURL & "image.png"))
                                                   End Sub)

                             Catch
                             End Try

                             Dispatcher.Invoke(Sub()
                                                   pb_progress.IsIndeterminate = False
                                                   pb_progress.Value = 0
                                                   ' Here the bar counts checked files. NextFile later
                                                   ' rescales it to bytes.
                                                   pb_progress.Maximum = data.v_files.Count
                                               End Sub)

                             Dim checkedFiles As Integer = 0
                             ' Existing files are queued only when their md5 differs from v_hash,
                             ' and missing files are always queued. For example, with three
                             ' entries where one matches, one differs and one is missing, two
                             ' files are queued and totalBytes is the sum of their two sizes.
                             For Each file As DownloadFile In data.v_files
                                 Dim targetPath As String = GetTargetPath(file.v_filename)
                                 If My.Computer.FileSystem.FileExists(targetPath) Then
                                     If Hash_generator("md5", targetPath) <> file.v_hash Then
                                         filesToDo.Add(file)
                                         totalBytes += file.v_size
                                     End If
                                 Else
                                     filesToDo.Add(file)
                                     totalBytes += file.v_size
                                     If file.v_filename.Contains(data.v_executable) Then
                                         installer = True
                                     End If
                                 End If
                                 checkedFiles += 1
                                 Dispatcher.Invoke(Sub()
                                                       pb_progress.Value = checkedFiles
                                                   End Sub)
                             Next

                             ' End terminates the whole process, so nothing after this runs when
                             ' there is nothing to do.
                             If filesToDo.Count = 0 Then
                                 MsgBox("Kein Update vorhanden.")
                                 End
                             End If

                             Dispatcher.Invoke(Sub()
                                                   pb_progress.Value = 0
                                               End Sub)

                             ' In installer mode the chain is started later by Button_Click. In
                             ' updater mode NextFile is called right away on the UI thread.
                             If installer Then
                                 Dispatcher.Invoke(Sub()
                                                       AnimateToHeight(255)
                                                       LBL_header.Text = "Willkommen beim Installer für " & data.v_name & " " & data.v_version & "!"

                                                   End Sub)
                             Else

                                 Dispatcher.Invoke(Sub()
                                                       LBL_header.Text = "Willkommen beim Updater für " & data.v_name & " " & data.v_version & "!"

                                                       AnimateToHeight(240)

                                                       NextFile()

                                                   End Sub)
                             End If


                         Catch ex As Exception
                             MsgBox("Fehler beim Starten des Launchers. Bitte wende dich mit folgenden Daten an den Support:" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
                             End
                         End Try
                     End Sub)

        Catch ex As Exception
            MsgBox("Fehler beim Starten des Launchers. Bitte wende dich mit folgenden Daten an den Support:" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
            End
        End Try
    End Sub
    ''' <summary>
    ''' Animates Height from its current value to the target over one second. With WPF's default
    ''' fill behaviour the animated value keeps holding the property after the animation ends.
    ''' </summary>
    Public Sub AnimateToHeight(height As Integer)

        Dim a As New DoubleAnimation()

        a.From = Me.Height
        a.To = height
        a.AccelerationRatio = 0.25
        a.Duration = TimeSpan.FromSeconds(1)

        BeginAnimation(Me.HeightProperty, a)


    End Sub
    ''' <summary>
    ''' One step of the download chain: it refreshes the byte progress and then either finishes,
    ''' once every queued file is done, or starts the async download of filesToDo(actFile).
    ''' Client_DownloadFileCompleted calls it again, which forms the loop.
    ''' </summary>
    Public Sub NextFile()

        Try
            If stopp = True Then Exit Sub
            ' Dispatcher.Invoke runs the delegate directly when called on the UI thread, so this
            ' works for any caller.
            Dispatcher.Invoke(Sub()
                                  pb_progress.Maximum = totalBytes
                                  pb_progress.Value = alrBytes
                              End Sub)

            ' Once actFile equals the count, every download has finished. Joining the move threads
            ' waits for each verify-and-move to complete before the success message and End.
            If filesToDo.Count = actFile Then
                For Each th In moveThreads
                    th.Join()
                Next
                MsgBox("Die Karte wurde erfolgreich heruntergeladen.")
                End
            Else
                Dispatcher.Invoke(Sub()
                                      LBL_header.Text = GetFileSize(alrBytes) & " von " & GetFileSize(totalBytes) & " | Datei " & actFile & " von " & filesToDo.Count & vbNewLine & filesToDo.Item(actFile).v_filename
                                  End Sub)

            End If

            ' Only the last path segment is escaped, so "maps/my file.dat" becomes
            ' "maps/my%20file.dat" and folder names are left unchanged.
            Dim url() As String = filesToDo.Item(actFile).v_filename.Split("/")
            url(url.Count - 1) = Uri.EscapeDataString(url.Last)
            Dim newURL As String = String.Join("/", url)

            ' The temp file is named by index, so file 2 goes to tmp2.tmp in basePath.
            ' CheckAndMoveFile later reads that same name for index 2.
            Client.DownloadFileAsync(New Uri(parentURL & "Files/" & newURL), Path.Combine(basePath, "tmp" & actFile & ".tmp"))

        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & vbNewLine & ex.StackTrace)
        End Try
    End Sub

    Private Sub Client_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles Client.DownloadProgressChanged
        ' The value is the bytes of earlier files plus this file's bytes so far. For example,
        ' alrBytes 5000 and 1200 received gives 6200 out of totalBytes.
        pb_progress.Value = e.BytesReceived + alrBytes
        lastFileBytes = e.TotalBytesToReceive

        LBL_header.Text = GetFileSize(e.BytesReceived + alrBytes) & " von " & GetFileSize(totalBytes) & " | Datei " & actFile & " von " & filesToDo.Count & vbNewLine & filesToDo.Item(actFile).v_filename
    End Sub
    ''' <summary>
    ''' Runs on its own thread, with the index passed as Object through Thread.Start. It compares
    ''' the temp file's md5 with the manifest hash and then replaces the target. On a mismatch or
    ''' any exception it sets stopp, shows a message, starts the executable again from the first
    ''' command-line argument and ends the process.
    ''' </summary>
    Public Sub CheckAndMoveFile(fileIndex As Object)
        Dim targetPath As String = ""
        Dim file As DownloadFile = Nothing
        Try
            file = filesToDo.Item(fileIndex)
            ' The index is the actFile value passed at completion, so this names the same temp
            ' file that NextFile downloaded into.
            If Hash_generator("md5", Path.Combine(basePath, "tmp" & CInt(fileIndex) & ".tmp")) = file.v_hash Then

                targetPath = GetTargetPath(file.v_filename)
                Dim dir As String = Path.GetDirectoryName(targetPath)
                If My.Computer.FileSystem.DirectoryExists(dir) = False Then
                    My.Computer.FileSystem.CreateDirectory(dir)
                End If

                ' The existing target is deleted first, and MoveFile is also told to overwrite.
                If My.Computer.FileSystem.FileExists(targetPath) Then
                    My.Computer.FileSystem.DeleteFile(targetPath)
                End If
                My.Computer.FileSystem.MoveFile(Path.Combine(basePath, "tmp" & CInt(fileIndex) & ".tmp"), targetPath, True)
            Else
                stopp = True

                MsgBox("Datei " & file.v_filename & " wurde fehlerhaft heruntergeladen. Dies daran liegen, dass die Verbindung zum Server gestört wurde oder während dem Download eine neue Version hochgeladen wurde. Sollte dieser Fehler öfter auftreten, wende dich bitte an den Support der Software. Versuche erneut.")
                Process.Start(Environment.GetCommandLineArgs(0))
                End
            End If
        Catch ex As Exception
            stopp = True
            MsgBox("Fehler beim Überschreiben von " & file.v_filename & ". Ist das Programm bzw eines der Programme noch geöffnet? Wenn ja, bitte schließen und dann auf OK drücken. Sollte die Fehlermeldung dann erneut auftreten, bitte an den Support der Software wenden." & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
            Process.Start(Environment.GetCommandLineArgs(0))
            End
        End Try
    End Sub
    ''' <summary>
    ''' Resolves a manifest name under basePath and rejects any result outside it. For basePath
    ''' C:\App, "data/x.bin" gives C:\App\data\x.bin, while "../x.bin" gives C:\x.bin, which fails
    ''' the prefix check and throws IOException.
    ''' </summary>
    Private Function GetTargetPath(relativeName As String) As String
        Dim root As String = Path.GetFullPath(basePath)
        ' The trailing separator keeps a sibling such as C:\App2\x from passing the prefix check
        ' for C:\App.
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then root &= Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(Path.Combine(root, relativeName.Replace("/", "\")))
        If Not full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Ungültiger Dateipfad: " & relativeName)
        End If
        Return full
    End Function
    ''' <summary>
    ''' After an error it stops and ends the process. Otherwise it hands this temp file to a new
    ''' verify-and-move thread, advances the counters and calls NextFile, so each verification runs
    ''' alongside the next download.
    ''' </summary>
    Private Sub Client_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles Client.DownloadFileCompleted
        If e.Error IsNot Nothing Then
            stopp = True
            MsgBox("Datei " & filesToDo.Item(actFile).v_filename & " konnte nicht heruntergeladen werden. Bitte prüfe die Verbindung zum Server und versuche es später erneut. Sollte dieser Fehler öfter auftreten, wende dich bitte an den Support der Software." & vbNewLine & vbNewLine & e.Error.Message)
            End
        End If
        Dim thr As New Thread(AddressOf CheckAndMoveFile)
        thr.Start(actFile)
        moveThreads.Add(thr)
        ' lastFileBytes is added before actFile advances, so the bar's base includes exactly the
        ' finished files.
        alrBytes += lastFileBytes
        actFile += 1
        Call NextFile()

    End Sub
    ''' <summary>
    ''' Picks a unit by powers of 1024 and rounds to 0, 1 or 2 decimals depending on the unit. For
    ''' example, 5,000,000 bytes / 1,048,576 = 4.768, which gives "4.8 MB".
    ''' </summary>
    Function GetFileSize(ByVal Size As Long, Optional ByVal ShowSizeType As Boolean = True) As String

        Dim tempsize As Double = Size
        Dim sizetype As String = ""
        If tempsize < 1024 Then
            sizetype = "B"
        ElseIf tempsize >= 1024 AndAlso tempsize < 1024 * 1024 Then
            sizetype = "KB"
            tempsize = Math.Round((tempsize / 1024), 0)
        ElseIf tempsize >= 1024 * 1024 AndAlso tempsize < 1024 * 1024 * 1024 Then
            sizetype = "MB"
            tempsize = Math.Round(((tempsize / 1024) / 1024), 1)
        Else
            sizetype = "GB"
            tempsize = Math.Round((((tempsize / 1024) / 1024) / 1024), 2)
        End If
        If ShowSizeType = True Then
            Return tempsize & " " & sizetype
        Else
            Return tempsize.ToString
        End If

    End Function
    ''' <summary>
    ''' Returns the lowercase hex digest of the file for md5, sha1 or sha256. Any other type name
    ''' shows a message and returns an empty string.
    ''' </summary>
    Public Function Hash_generator(ByVal hash_type As String, ByVal file_name As String) As String

        Dim h_a As HashAlgorithm

        If hash_type.ToLower = "md5" Then
            h_a = MD5.Create()
        ElseIf hash_type.ToLower = "sha1" Then
            h_a = SHA1.Create()
        ElseIf hash_type.ToLower = "sha256" Then
            h_a = SHA256.Create()
        Else
            MsgBox("Unknown type of hash : " & hash_type, MsgBoxStyle.Critical)
            Return ""
        End If


        Dim arrbyte As Byte()

        ' The whole file is streamed through the hash from its first byte.
        Dim fs As FileStream = File.OpenRead(file_name)
        fs.Position = 0
        arrbyte = h_a.ComputeHash(fs)
        Dim hash As String = PrintByteArray(arrbyte)
        fs.Close()
        Return hash

    End Function
    ''' <summary>
    ''' Writes two hex digits per byte and then lowercases the result, so {0xAB, 0x01} becomes
    ''' "ab01". The comparisons with v_hash use plain &lt;&gt;, so only lowercase manifest hashes
    ''' match.
    ''' </summary>
    Public Function PrintByteArray(ByVal array As Byte()) As String

        Dim hexvalue As String = ""
        Dim i As Integer
        For i = 0 To array.Length - 1
            hexvalue += array(i).ToString("X2")
        Next
        Return hexvalue.ToLower

    End Function
    ''' <summary>
    ''' Starts the download chain in installer mode after growing the window.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

        AnimateToHeight(240)

        Call NextFile()

    End Sub
    Private Sub MainWindow_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' Dragging with the left button anywhere on the window moves it.
        If e.ChangedButton = Input.MouseButton.Left Then
            Me.DragMove()
        End If
    End Sub

End Class
