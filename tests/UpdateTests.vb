Imports System.IO
Imports MainProduct
Imports Xunit

' End-to-end: Zenvitor started as the main product starts it, against the stand-in's server on 127.0.0.1.
Public Class UpdateTests
    Private Shared Sub RunToEnd(ByVal run As UpdateRun, ByVal ParamArray args As String())
        ' Start hands Zenvitor the run's own temp folder and start log through its environment, so
        ' each run sees only its own files.
        Dim updater As Process = run.Start(args)
        ' A run gets 60 seconds; on timeout it is killed before failing, so no Zenvitor process
        ' outlives the test.
        If Not updater.WaitForExit(60000) Then
            updater.Kill()
            Assert.True(False, "Zenvitor did not end by itself")
        End If
    End Sub

    ' The product that Zenvitor starts as it ends may still be starting when Zenvitor has ended.
    Private Shared Function WaitForStarts(ByVal run As UpdateRun, ByVal count As Integer) As String()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Polls the start log every 100 ms for at most 10 seconds, then returns what it holds, so
        ' a missing start shows up in the caller's assertion rather than here.
        While run.Starts.Length < count AndAlso watch.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(100)
        End While
        Return run.Starts
    End Function

    ' As its user would, presses a key in each message box that Zenvitor shows, until Zenvitor ends.
    ' Its window bears the boxes' title until it has read its texts; the key does nothing there.
    Private Shared Sub AnswerToEnd(ByVal updater As Process, ByVal key As String)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not updater.WaitForExit(200)
            If watch.ElapsedMilliseconds > 60000 Then
                updater.Kill()
                Assert.True(False, "Zenvitor did not end")
            End If
            ' Finds every window titled exactly "Software Update", the software_update text from
            ' the command XML; xdotool prints one window id per line.
            Dim search As New ProcessStartInfo("xdotool", "search --name ""^Software Update$""")
            search.UseShellExecute = False
            search.RedirectStandardOutput = True
            For Each box As String In Process.Start(search).StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                ' The loop repeats every 200 ms, so a box shown after an earlier one is answered
                ' too.
                Process.Start("xdotool", "key --window " & box & " " & key).WaitForExit()
            Next
        End While
    End Sub

    <Fact>
    Public Sub IncrementalUpdateUnpacksIntoProductFolderAndStartsProduct()
        Using run As New UpdateRun(full:=False)
            RunToEnd(run, run.CommandXml)
            Assert.True(File.Exists(Path.Combine(run.AppDir, "readme.txt")))
            Assert.True(File.Exists(Path.Combine(run.AppDir, "data", "new.dat")))
            ' The start log holds the file name, a space and the joined arguments, so a product
            ' started without arguments appears as "Product.exe " with a trailing space.
            Assert.Equal({"Product.exe "}, WaitForStarts(run, 1))
            ' Zenvitor must leave no copy of 7z and nothing in its temp folder after unpacking.
            Assert.False(File.Exists(run.Zip7Path))
            Assert.Empty(Directory.GetFiles(run.TempDir))
        End Using
    End Sub

    <Fact>
    Public Sub FullUpdateRunsInstallerSilentlyThenStartsProduct()
        Using run As New UpdateRun(full:=True)
            RunToEnd(run, run.CommandXml)
            Dim starts As String() = WaitForStarts(run, 2)
            Assert.Equal(2, starts.Length)
            ' The installer runs first with /SILENT, as InstallType "silent" asks, and the product
            ' only after it.
            Assert.EndsWith(".exe /SILENT", starts(0))
            Assert.Equal("Product.exe ", starts(1))
        End Using
    End Sub

    <Fact>
    Public Sub DroppedConnectionIsRetried()
        Using run As New UpdateRun(full:=False)
            ' The first request is aborted unanswered; exactly two requests mean Zenvitor retried
            ' once and the second succeeded.
            run.DroppedRequests = 1
            RunToEnd(run, run.CommandXml)
            Assert.Equal(2, run.Requests.Count)
            Assert.Equal({"Product.exe "}, WaitForStarts(run, 1))
        End Using
    End Sub

    ' from a server that honours the range, one that sends the whole package instead, and one that sends no length
    <Theory>
    <InlineData(False, False)>
    <InlineData(True, False)>
    <InlineData(False, True)>
    Public Sub InterruptedDownloadAsksForTheRestAndCompletes(ByVal ignoreRange As Boolean, ByVal noLength As Boolean)
        Using run As New UpdateRun(full:=False)
            run.IgnoreRange = ignoreRange
            run.NoLength = noLength
            Dim part As Integer = run.Package.Length \ 2
            ' The partial file Zenvitor resumes from is named by the 32-character md5 of the
            ' download URL joined with the available version "2.0", plus ".zip.temp", in the temp
            ' folder Zenvitor is given.
            Dim tempFile As String = Path.Combine(run.TempDir, Utils.Utils.md5(run.DownloadURL + "2.0", 32) + ".zip.temp")
            File.WriteAllBytes(tempFile, run.Package.Take(part).ToArray())
            RunToEnd(run, run.CommandXml)
            ' Each case makes only one request, from the half already on disk, so a whole-package
            ' 200 or a chunked answer must still yield the complete file.
            Assert.Equal({"GET /update/package.zip bytes=" & part & "-"}, run.Requests)
            Assert.True(File.Exists(Path.Combine(run.AppDir, "data", "new.dat")))
            Assert.Equal({"Product.exe "}, WaitForStarts(run, 1))
        End Using
    End Sub

    <Fact>
    Public Sub RunningProductIsNotClosedWhenTheUserCancels()
        Using run As New UpdateRun(full:=False)
            ' Copying /bin/sleep over the product makes it keep running for 30 seconds while
            ' Zenvitor asks to close it.
            File.Copy("/bin/sleep", run.ExecutablePath, True)   ' an installed product that keeps running
            Using product As Process = Process.Start(New ProcessStartInfo(run.ExecutablePath, "30") With {.UseShellExecute = False})
                ' Escape cancels each box; the product must survive and nothing may be unpacked.
                AnswerToEnd(run.Start(run.CommandXml), "Escape")
                Assert.False(product.HasExited)
                Assert.False(File.Exists(Path.Combine(run.AppDir, "readme.txt")))
                product.Kill()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WithoutCommandXmlEndsWithoutWindow()
        Using run As New UpdateRun(full:=False)
            ' Neither no argument nor a path to a missing file may lead to a download or a start.
            RunToEnd(run)
            RunToEnd(run, Path.Combine(run.Root, "missing.xml"))
            Assert.Empty(run.Requests)
            Assert.Empty(run.Starts)
        End Using
    End Sub
End Class
