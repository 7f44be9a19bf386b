Imports System.Threading
Imports System.IO
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports Utils

Public Class frmMain
    ''' <summary>
    ''' Holds the downloader used by other parts of the form; StartDownload itself uses
    ''' HttpWebRequest instead.
    ''' </summary>
    Private m_Webclient As WebClient = Nothing
    Private m_UpdateInfo As UpdateInfo = Nothing
    ''' <summary>
    ''' The request and response for the current attempt; each pass of the retry loop in
    ''' StartDownload replaces both.
    ''' </summary>
    Private m_httpRequest As HttpWebRequest = Nothing
    Private m_httpResponse As HttpWebResponse = Nothing
    ''' <summary>
    ''' Writes into the ".temp" file. m_startPos is how many bytes that file held when the attempt
    ''' began, and it becomes the offset of the HTTP range request, so an interrupted download
    ''' resumes instead of restarting.
    ''' </summary>
    Private m_fileStream As Stream = Nothing
    Private m_startPos As Long = 0
    ''' <summary>
    ''' m_totalBytes is the expected final size (response body length plus the resume offset).
    ''' m_downloadedBytes counts bytes on disk so far, including the resumed part. Both are read by
    ''' the progress lambda on the UI thread.
    ''' </summary>
    Private m_totalBytes As Long = 0
    Private m_downloadedBytes As Long = 0
    ''' <summary>
    ''' Restarted after each progress refresh, which limits UI updates to roughly one per second.
    ''' </summary>
    Private m_stopWatch As Stopwatch = Nothing
    ''' <summary>
    ''' The retry loop runs from 0 to this value inclusive, so a download gets six attempts, and
    ''' failures are reported only on the last one.
    ''' </summary>
    Private Const MAX_RETRY_COUNT As Integer = 5

    ''' <summary>
    ''' Marshals to the UI thread and shows the generic failure text, with the detail on a new line
    ''' when there is one. It then ends the whole process with End, so no caller code runs after it.
    ''' For example, "timeout" gives the fixed sentence followed by a line break and "timeout".
    ''' </summary>
    Private Sub DisplayErrorMessage(ByVal message As String)
        Invoke(Sub()
                   Dim error_message As String = "Update failed, downloading the update package failed. Please check your network connection and retry."
                   If Not String.IsNullOrEmpty(message) Then
                       error_message += vbCrLf + message
                   End If
                   MsgBox(error_message, MsgBoxStyle.Critical, Lang.GetLang("software_update", ""))
                   End
               End Sub)
    End Sub

    ''' <summary>
    ''' Closing goes through frmMain_FormClosing, which asks for confirmation first.
    ''' </summary>
    Private Sub buttonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' No cancels the close. Yes kills the current process outright, which also stops the download
    ''' thread; that thread is a foreground thread, so closing the form alone would not end the
    ''' process.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim result As MsgBoxResult = MsgBox(Lang.GetLang("confirm_cancel_version", ""), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Lang.GetLang("software_update", ""))
        If MsgBoxResult.No = result Then
            e.Cancel = True
        Else
            Try
                Process.GetCurrentProcess().Kill()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads the update description from the XML file given as the first command-line argument,
    ''' fills m_UpdateInfo and the language table, then sizes the form. With no argument, or a path
    ''' that does not exist, the process ends silently. A parse error ends it through
    ''' DisplayErrorMessage.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.icon
        ResMgr.SetDpiAware()
        picImage.Image = ResMgr.ImageUpdate
        Control.CheckForIllegalCrossThreadCalls = False
        Me.Font = SystemFonts.CaptionFont
        lblChecking.Font = New Font(SystemFonts.CaptionFont.FontFamily, SystemFonts.CaptionFont.Size, FontStyle.Bold)
        m_UpdateInfo = New UpdateInfo()
        lblDownloadStatus.Text = ""
        Try
            ' cmd xpath: /Zenvitor/Update
            ' cmd xpath: /Zenvitor/Lang/item[@name='xxx']
            Dim args As String() = Environment.GetCommandLineArgs()
            If args.Length >= 2 Then
                Dim cmd_xml As String = args(1)
                If File.Exists(cmd_xml) Then
                    Try
                        Dim xmldoc As New XmlDocument()
                        ' With no resolver, external entities and DTD references in the command
                        ' file are not fetched.
                        xmldoc.XmlResolver = Nothing
                        xmldoc.Load(cmd_xml)

                        ' DownloadURL through DisplayLanguageCode are required. If one of them, or
                        ' the Update node itself, is missing, SelectSingleNode returns Nothing and
                        ' the InnerText access throws into the catch below.
                        Dim xmlUpdate As XmlNode = xmldoc.SelectSingleNode("/Zenvitor/Update")
                        ' DownloadURL and Advertisement are passed through Base64.Decoder; the
                        ' other fields are used as plain text.
                        m_UpdateInfo.DownloadURL = Base64.Decoder(xmlUpdate.SelectSingleNode("DownloadURL").InnerText)
                        m_UpdateInfo.ProductName = xmlUpdate.SelectSingleNode("ProductName").InnerText
                        m_UpdateInfo.AvalibleVersion = xmlUpdate.SelectSingleNode("AvalibleVersion").InnerText
                        m_UpdateInfo.InstalledVersion = xmlUpdate.SelectSingleNode("InstalledVersion").InnerText
                        m_UpdateInfo.ExecutablePath = xmlUpdate.SelectSingleNode("ExecutablePath").InnerText
                        m_UpdateInfo.Zip7Path = xmlUpdate.SelectSingleNode("Zip7Path").InnerText
                        m_UpdateInfo.DisplayLanguageName = xmlUpdate.SelectSingleNode("DisplayLanguageName").InnerText
                        m_UpdateInfo.DisplayLanguageCode = xmlUpdate.SelectSingleNode("DisplayLanguageCode").InnerText
                        If (Not xmlUpdate.SelectSingleNode("Advertisement") Is Nothing) Then
                            m_UpdateInfo.Advertisement = Base64.Decoder(xmlUpdate.SelectSingleNode("Advertisement").InnerText)
                        End If

                        If (Not xmlUpdate.SelectSingleNode("InstallType") Is Nothing) Then
                            ' Lower-cased and trimmed, so execFullUpdate can compare it with
                            ' "silent" and "verysilent" exactly.
                            m_UpdateInfo.InstallType = xmlUpdate.SelectSingleNode("InstallType").InnerText.ToLower().Trim()
                        End If

                        Dim xmlMD5 As XmlNode = xmlUpdate.SelectSingleNode("MD5")
                        If Not xmlMD5 Is Nothing Then
                            ' Left unset when absent, in which case IsExpectedChecksum accepts any
                            ' file.
                            m_UpdateInfo.MD5 = xmlMD5.InnerText
                        End If

                        Dim xmlFullUpdate As XmlNode = xmlUpdate.SelectSingleNode("FullUpdate")
                        If (Not xmlFullUpdate Is Nothing) Then
                            ' "1" selects a full installer package and "0" an incremental archive;
                            ' non-numeric text makes CDbl throw, which ends the program.
                            m_UpdateInfo.FullUpdate = (CDbl(xmlFullUpdate.InnerText) = 1)
                        End If

                        ' Each item's name attribute becomes the key and its trimmed text the
                        ' value for Lang.GetLang. An item without a name attribute makes ItemOf
                        ' return Nothing and throws.
                        Dim xmlLangs As XmlNodeList = xmldoc.SelectNodes("/Zenvitor/Lang/item")
                        For Each xmlLangItem As XmlNode In xmlLangs
                            Dim key As String = xmlLangItem.Attributes.ItemOf("name").InnerText.Trim()
                            Dim value As String = xmlLangItem.InnerText.Trim()
                            Lang.SetLang(key, value)
                        Next

                        Me.Text = String.Format("{0} - {1} v{2}", Lang.GetLang("software_update", ""), m_UpdateInfo.ProductName, m_UpdateInfo.AvalibleVersion)
                        buttonCancel.Text = Lang.GetLang("button_cancel", "")
                        ' 下载中
                        lblChecking.Text = String.Format("{0}...", Lang.GetLang("downloading_update", ""), m_UpdateInfo.ProductName, m_UpdateInfo.AvalibleVersion)
                        ' 重置控件大小和位置
                        lblChecking.Top = picImage.Top + ((picImage.Height - lblChecking.Height) / 2)
                        ' The progress bar sits 10 px below the image; its width is set further
                        ' down from the Cancel button.
                        progressbarChecking.Top = picImage.Bottom + 10
                        ' Measures a sample status string in the bold font to reserve room for
                        ' progress text. The form width is the larger of label right + 200 and
                        ' label left + that width + button width + 200.
                        Dim statusTextWidth As Integer = TextRenderer.MeasureText("11.11 MB / 24.31 MB (10.22%)", lblChecking.Font).Width
                        Me.Width = Math.Max(lblChecking.Right + 200, lblChecking.Left + statusTextWidth + buttonCancel.Width + 200)

                        If Not String.IsNullOrEmpty(m_UpdateInfo.Advertisement) Then
                            ' Advertisement HTML gets 300 extra pixels of form height for the
                            ' embedded browser.
                            Me.Height = Me.Height + 300
                            webBrowser.DocumentText = m_UpdateInfo.Advertisement
                            webBrowser.Visible = True
                        Else
                            webBrowser.Visible = False
                        End If

                        ' The Cancel button is pinned to the bottom-right of the client area after
                        ' resizing. The progress bar, status label and browser are then sized from
                        ' its position, so this must follow the Width and Height changes.
                        buttonCancel.Left = ClientSize.Width - buttonCancel.Width - 20
                        buttonCancel.Top = ClientSize.Height - buttonCancel.Height - 10

                        progressbarChecking.Width = buttonCancel.Right - progressbarChecking.Left
                        lblDownloadStatus.Top = buttonCancel.Top + ((buttonCancel.Height - lblDownloadStatus.Height) / 2)

                        ' The browser fills the space from its top down to 10 px above the button.
                        webBrowser.Height = buttonCancel.Top - webBrowser.Top - 10
                        webBrowser.Width = buttonCancel.Right - webBrowser.Left

                    Catch ex As Exception
                        DisplayErrorMessage(ex.Message)
                    End Try
                Else
                    End
                End If
            Else
                End

            End If
        Catch ex As Exception
            DisplayErrorMessage(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The download runs on its own thread so the form stays responsive; progress reaches the UI
    ''' through Invoke.
    ''' </summary>
    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim t As New Thread(AddressOf StartDownload)
        t.Start()
        Me.TopMost = False
    End Sub

    ''' <summary>
    ''' Names the target in the temp directory from Utils.md5 of URL plus version, so the same
    ''' package keeps the same name across runs and a leftover ".temp" file is resumed. A full
    ''' package gets ".exe" because it is run directly; an incremental one gets ".zip" for 7-Zip.
    ''' </summary>
    Private Sub StartDownload()
        If Not m_UpdateInfo.FullUpdate Then
            m_UpdateInfo.DownloadedFile = Path.Combine(Path.GetTempPath(), String.Format("{0}.zip", Utils.md5(m_UpdateInfo.DownloadURL + m_UpdateInfo.AvalibleVersion, 32)))
        Else
            m_UpdateInfo.DownloadedFile = Path.Combine(Path.GetTempPath(), String.Format("{0}.exe", Utils.md5(m_UpdateInfo.DownloadURL + m_UpdateInfo.AvalibleVersion, 32)))
        End If
        m_UpdateInfo.DownloadedTempFile = m_UpdateInfo.DownloadedFile + ".temp"


        ServicePointManager.DefaultConnectionLimit = 100

        ' Each pass opens the temp file, requests the remaining bytes, appends them, then checks
        ' length and checksum. Only a verified complete file leaves the loop, through execUpdate
        ' and Exit For; every other outcome falls through to the next pass.
        For i As Integer = 0 To MAX_RETRY_COUNT
            Try
                If Not String.IsNullOrEmpty(m_UpdateInfo.DownloadedTempFile) Then
                    If File.Exists(m_UpdateInfo.DownloadedTempFile) Then
                        ' Open leaves the position at 0, so seeking m_startPos from the current
                        ' position lands at the end of the file, where new bytes are appended.
                        m_fileStream = File.Open(m_UpdateInfo.DownloadedTempFile, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
                        m_startPos = m_fileStream.Length
                        m_fileStream.Seek(m_startPos, SeekOrigin.Current)
                    Else
                        m_fileStream = New FileStream(m_UpdateInfo.DownloadedTempFile, FileMode.Create, FileAccess.Write)
                        m_startPos = 0
                    End If
                End If

                m_httpRequest = CType(WebRequest.Create(m_UpdateInfo.DownloadURL), HttpWebRequest)
                m_httpRequest.Timeout = 20000
                m_httpRequest.Headers.Add(Utils.GetHttpAcceptLanguage())
                ' Asks for bytes from m_startPos onward. For example, 3,000,000 bytes on disk send
                ' the range "bytes=3000000-".
                If m_startPos > 0 Then m_httpRequest.AddRange(m_startPos)

                Try
                    m_httpResponse = CType(m_httpRequest.GetResponse, HttpWebResponse)
                    If m_startPos > 0 AndAlso m_httpResponse.StatusCode <> HttpStatusCode.PartialContent Then
                        ' the server sent the whole package, not the rest: write it from the start
                        m_fileStream.SetLength(0)
                        m_startPos = 0
                    End If
                    ' Total is body length plus offset. For example, 2,000,000 bytes on disk and a
                    ' 206 with 5,000,000 remaining give 7,000,000. When the body length equals the
                    ' offset, the copy is skipped and the file goes straight to the length check.
                    If m_httpResponse.ContentLength <> m_startPos Then
                        m_totalBytes = m_httpResponse.ContentLength + m_startPos
                        m_stopWatch = New Stopwatch
                        m_stopWatch.Start()

                        Dim s As Stream = m_httpResponse.GetResponseStream
                        m_downloadedBytes = m_startPos
                        Dim buffer(16384) As Byte
                        Dim iResponseSize As Long = s.Read(buffer, 0, buffer.Length)
                        While (iResponseSize > 0)
                            ' Counted before the write, so the figure includes the chunk being
                            ' written.
                            m_downloadedBytes += iResponseSize
                            Try
                                m_fileStream.Write(buffer, 0, iResponseSize)
                                iResponseSize = s.Read(buffer, 0, buffer.Length)
                                ' Refreshes only after at least a second has passed and only when
                                ' the length is known. The percentage is downloaded / total * 100,
                                ' rounded to two places; for example, 2,500,000 of 10,000,000
                                ' gives 25, which also sets the bar value.
                                If m_stopWatch.ElapsedMilliseconds >= 1000 AndAlso m_httpResponse.ContentLength >= 0 Then
                                    Invoke(Sub()
                                               If progressbarChecking.Style = ProgressBarStyle.Marquee Then
                                                   progressbarChecking.Style = ProgressBarStyle.Blocks
                                               End If
                                               ' Display the information
                                               Dim percentDown As Double = Math.Round(m_downloadedBytes / m_totalBytes * 100.0, 2)
                                               progressbarChecking.Value = percentDown
                                               lblDownloadStatus.Text = String.Format("{0} / {1} ({2}%)", Utils.FormatSizeFromByte(m_downloadedBytes, 2), Utils.FormatSizeFromByte(m_totalBytes, 2), percentDown)
                                               m_stopWatch.Reset()
                                               m_stopWatch.Start()
                                           End Sub)
                                End If
                            Catch ex As Exception
                                ' A read or write failure stops copying. The length check below
                                ' then moves on to another pass, and the partial file stays on
                                ' disk for resuming.
                                Exit While
                            End Try
                        End While
                        ' without a length, the package is whole when the body has ended
                        If m_httpResponse.ContentLength < 0 AndAlso iResponseSize = 0 Then m_totalBytes = m_downloadedBytes
                        ' Closed here so the length check and File.Move can use the file.
                        If Not s Is Nothing Then s.Close()
                        If Not m_fileStream Is Nothing Then m_fileStream.Close()
                    End If
                    ' The file counts as complete only when its size equals m_totalBytes.
                    If File.Exists(m_UpdateInfo.DownloadedTempFile) Then
                        Dim fi As New FileInfo(m_UpdateInfo.DownloadedTempFile)
                        If fi.Length = m_totalBytes Then
                            ' A complete file with the wrong hash is deleted, so the next pass
                            ' downloads from zero rather than resuming bad data.
                            If Not IsExpectedChecksum(m_UpdateInfo.DownloadedTempFile) Then
                                Try
                                    File.Delete(m_UpdateInfo.DownloadedTempFile)
                                Catch ex As Exception
                                End Try
                                If i >= MAX_RETRY_COUNT Then
                                    DisplayErrorMessage(Lang.GetLang("update_failed", ""))
                                End If
                                Continue For
                            End If
                            Try
                                ' A package left from an earlier run is deleted. If it is locked,
                                ' a random name from GetRandomFileName is inserted before the
                                ' extension instead, giving for example the hash, then the random
                                ' part, then ".zip".
                                If File.Exists(m_UpdateInfo.DownloadedFile) Then
                                    Try
                                        File.Delete(m_UpdateInfo.DownloadedFile)
                                    Catch ex As Exception
                                        m_UpdateInfo.DownloadedFile = Path.Combine(Path.GetDirectoryName(m_UpdateInfo.DownloadedFile), Path.GetFileNameWithoutExtension(m_UpdateInfo.DownloadedFile) + Path.GetRandomFileName() + Path.GetExtension(m_UpdateInfo.DownloadedFile))
                                    End Try
                                End If
                                File.Move(m_UpdateInfo.DownloadedTempFile, m_UpdateInfo.DownloadedFile)
                                ' execUpdate continues on the UI thread and an install thread, and
                                ' the install thread ends the process when done.
                                execUpdate()
                                Exit For
                            Catch ex As Exception
                                If i >= MAX_RETRY_COUNT Then
                                    DisplayErrorMessage(ex.Message)
                                End If
                            End Try
                        Else
                            If i >= MAX_RETRY_COUNT Then
                                DisplayErrorMessage(Lang.GetLang("update_failed", ""))
                            Else
                                ' continue
                            End If
                        End If
                    Else
                        If i >= MAX_RETRY_COUNT Then
                            DisplayErrorMessage(Lang.GetLang("update_failed", ""))
                        Else
                            ' continue
                        End If
                    End If

                Catch ex As Exception
                    ' An HTTP error status (ProtocolError) discards the partial temp file, so the
                    ' next pass requests the whole file from zero. Other failures, such as
                    ' timeouts, keep it for resuming.
                    If TypeOf ex Is WebException Then
                        If (CType(ex, WebException).Status = WebExceptionStatus.ProtocolError) Then
                            Try
                                If Not m_fileStream Is Nothing Then
                                    m_fileStream.Close()
                                    File.Delete(m_UpdateInfo.DownloadedTempFile)
                                End If
                            Catch ex2 As Exception
                            End Try
                        End If
                    End If
                    If i >= MAX_RETRY_COUNT Then
                        DisplayErrorMessage(ex.Message)
                    Else
                        ' continue
                    End If
                End Try
            Catch ex As Exception
                ' Errors outside the inner Try, such as failing to open the temp file, end the
                ' program at once without another pass.
                DisplayErrorMessage(ex.Message)
            Finally
                ' A stream that is already closed reports CanWrite as False, so it is not closed a
                ' second time.
                If Not m_fileStream Is Nothing AndAlso m_fileStream.CanWrite Then
                    m_fileStream.Close()
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' With no expected MD5, any file passes. Otherwise the whole file is hashed into uppercase hex
    ''' without dashes and compared, ignoring case, with the trimmed expected value; for example,
    ''' bytes 0A FF give "0AFF", which matches "0aff".
    ''' </summary>
    Private Function IsExpectedChecksum(ByVal filePath As String) As Boolean
        If String.IsNullOrEmpty(m_UpdateInfo.MD5) Then Return True
        Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Using fs As FileStream = File.OpenRead(filePath)
                Dim hash As String = BitConverter.ToString(hasher.ComputeHash(fs)).Replace("-", "")
                Return String.Equals(hash, m_UpdateInfo.MD5.Trim(), StringComparison.OrdinalIgnoreCase)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs inside Invoke on the UI thread. It switches the bar to marquee, asks to close running
    ''' copies of the program and kills them, then starts the install thread. Choosing Cancel ends
    ''' the program and leaves the downloaded package in place.
    ''' </summary>
    Private Sub execUpdate()
        Try
            Invoke(Sub()
                       lblChecking.Text = Lang.GetLang("installing_updates", "Updates are being installed...")
                       lblDownloadStatus.Visible = False
                       progressbarChecking.Style = ProgressBarStyle.Marquee

                       ' Processes are found by file name, but only those whose main module path
                       ' equals ExecutablePath are killed, so a same-named program in another
                       ' folder keeps running.
                       Dim ps As Process() = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(m_UpdateInfo.ExecutablePath))
                       If ps.Length > 0 Then
                           Dim msg As String = String.Format(Lang.GetLang("confirm_close_to_update", ""), m_UpdateInfo.ProductName)
                           If MsgBox(msg, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkCancel, Lang.GetLang("software_update", "")) = MsgBoxResult.Cancel Then End
                           For Each pro As Process In ps
                               If pro.MainModule.FileName = m_UpdateInfo.ExecutablePath Then
                                   pro.Kill()
                               End If
                           Next
                       End If

                       ' Runs the full or incremental install, deletes the package, then ends the
                       ' process with End. End does not raise FormClosing, so no confirmation is
                       ' shown.
                       Dim installThread As New Thread(Sub()
                                                           If m_UpdateInfo.FullUpdate Then
                                                               execFullUpdate()
                                                           Else
                                                               execIncrementalUpdate()
                                                           End If
                                                           Try
                                                               File.Delete(m_UpdateInfo.DownloadedFile)
                                                           Catch ex As Exception
                                                           End Try
                                                           End
                                                       End Sub)
                       installThread.Start()
                   End Sub)
        Catch ex As Exception
            End
        End Try
    End Sub

    ''' <summary>
    ''' Runs the downloaded installer and waits for it. InstallType "silent" passes "/SILENT" and
    ''' "verysilent" passes "/VERYSILENT"; any other value passes no arguments. A nonzero exit shows
    ''' the code, reruns the installer interactively, restarts the program and ends.
    ''' </summary>
    Private Sub execFullUpdate()
        ' execute
        Try
            Dim pro As New Process()
            pro.StartInfo.FileName = m_UpdateInfo.DownloadedFile
            If m_UpdateInfo.InstallType = "silent" OrElse m_UpdateInfo.InstallType = "verysilent" Then
                pro.StartInfo.Arguments = "/" + m_UpdateInfo.InstallType.ToUpper()
            End If
            pro.Start()
            pro.WaitForExit()
            If pro.ExitCode <> 0 Then
                MsgBox(String.Format("A fatal error (code: {0}) occurred during the actual installation process. {1}Try to manually install this update.", pro.ExitCode, vbCrLf), MsgBoxStyle.Critical, Lang.GetLang("software_update", ""))
                pro.StartInfo.Arguments = Nothing
                pro.Start()
                pro.WaitForExit()
                Process.Start(m_UpdateInfo.ExecutablePath)
                End
            End If
            ' Starts the updated program after a zero exit code.
            Process.Start(m_UpdateInfo.ExecutablePath)
        Catch ex As Exception
            DisplayErrorMessage(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the archive over the program folder, then restarts the program. Any failure,
    ''' including a missing 7-Zip, is reported and ends the program.
    ''' </summary>
    Private Sub execIncrementalUpdate()
        ' unzip files to app path and replace it
        Try
            unzip_replace_files()
            Process.Start(m_UpdateInfo.ExecutablePath)
        Catch ex As Exception
            DisplayErrorMessage(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Calls 7-Zip with "x" to keep folder paths, "-y" to answer yes to every prompt so existing
    ''' files are overwritten, and "-o" set to the folder of ExecutablePath. For example,
    ''' C:\App\app.exe gives x -y -o"C:\App" followed by the quoted package path.
    ''' </summary>
    Private Sub unzip_replace_files()
        Try
            If File.Exists(m_UpdateInfo.Zip7Path) Then
                Dim args As String = String.Format("x -y -o""{0}"" ""{1}""", Path.GetDirectoryName(m_UpdateInfo.ExecutablePath), m_UpdateInfo.DownloadedFile)
                Dim p As New Process()
                With p.StartInfo
                    .FileName = m_UpdateInfo.Zip7Path
                    .UseShellExecute = False
                    .RedirectStandardOutput = True
                    .RedirectStandardError = True
                    .CreateNoWindow = True
                    .Arguments = args
                End With
                p.Start()
                ' Output and error are read asynchronously, so full pipes cannot block the child
                ' process while WaitForExit waits.
                p.BeginOutputReadLine()
                p.BeginErrorReadLine()
                p.WaitForExit()

                ' On a nonzero exit, Retry runs the extraction again recursively. Cancel returns
                ' normally, so execIncrementalUpdate still starts the program.
                If p.ExitCode <> 0 Then
                    Dim msg As String = Lang.GetLang("update_failed", "")
                    Dim res As MsgBoxResult = MsgBox(msg, MsgBoxStyle.Critical + MsgBoxStyle.RetryCancel, Lang.GetLang("software_update", ""))
                    If res = MsgBoxResult.Retry Then
                        unzip_replace_files()
                    End If
                Else
                    ' After a successful extraction, Zip7Path is passed to DeleteFile.
                    DeleteFile(m_UpdateInfo.Zip7Path)
                End If
            Else
                ' Thrown when 7-Zip is missing; execIncrementalUpdate catches it and reports the
                ' message.
                Throw New FileNotFoundException("7-Zip not found: " + m_UpdateInfo.Zip7Path)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
