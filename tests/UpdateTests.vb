Imports System.IO
Imports MainProduct
Imports Xunit

' End-to-end: Zenvitor started as the main product starts it, against the stand-in's server on 127.0.0.1.
Public Class UpdateTests
    Private Shared Sub RunToEnd(ByVal run As UpdateRun, ByVal ParamArray args As String())
        Dim updater As Process = run.Start(args)
        If Not updater.WaitForExit(60000) Then
            updater.Kill()
            Assert.True(False, "Zenvitor did not end by itself")
        End If
    End Sub

    ' The product that Zenvitor starts as it ends may still be starting when Zenvitor has ended.
    Private Shared Function WaitForStarts(ByVal run As UpdateRun, ByVal count As Integer) As String()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While run.Starts.Length < count AndAlso watch.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(100)
        End While
        Return run.Starts
    End Function

    <Fact>
    Public Sub IncrementalUpdateUnpacksIntoProductFolderAndStartsProduct()
        Using run As New UpdateRun(full:=False)
            RunToEnd(run, run.CommandXml)
            Assert.True(File.Exists(Path.Combine(run.AppDir, "readme.txt")))
            Assert.True(File.Exists(Path.Combine(run.AppDir, "data", "new.dat")))
            Assert.Equal({"Product.exe "}, WaitForStarts(run, 1))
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
            Assert.EndsWith(".exe /SILENT", starts(0))
            Assert.Equal("Product.exe ", starts(1))
        End Using
    End Sub

    <Fact>
    Public Sub DroppedConnectionIsRetried()
        Using run As New UpdateRun(full:=False)
            run.DroppedRequests = 1
            RunToEnd(run, run.CommandXml)
            Assert.Equal(2, run.Requests.Count)
            Assert.Equal({"Product.exe "}, WaitForStarts(run, 1))
        End Using
    End Sub

    <Fact>
    Public Sub InterruptedDownloadAsksForTheRestAndCompletes()
        Using run As New UpdateRun(full:=False)
            Dim part As Integer = run.Package.Length \ 2
            Dim tempFile As String = Path.Combine(run.TempDir, Utils.Utils.md5(run.DownloadURL + "2.0", 32) + ".zip.temp")
            File.WriteAllBytes(tempFile, run.Package.Take(part).ToArray())
            RunToEnd(run, run.CommandXml)
            Assert.Equal({"GET /update/package.zip bytes=" & part & "-"}, run.Requests)
            Assert.True(File.Exists(Path.Combine(run.AppDir, "data", "new.dat")))
            Assert.Equal({"Product.exe "}, WaitForStarts(run, 1))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutCommandXmlEndsWithoutWindow()
        Using run As New UpdateRun(full:=False)
            RunToEnd(run)
            RunToEnd(run, Path.Combine(run.Root, "missing.xml"))
            Assert.Empty(run.Requests)
            Assert.Empty(run.Starts)
        End Using
    End Sub
End Class
