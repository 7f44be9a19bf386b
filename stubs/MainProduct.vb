' Stand-in for the main product that starts Zenvitor, for its update server, for the installed
' product and for the full installer. None of it is part of Zenvitor.
'   MainProduct.exe incremental|full [ad]
'     plays the main product: lays out an installed product under the temp folder, serves the
'     update package on 127.0.0.1 (with Range requests), writes the command XML and starts
'     Zenvitor with it under the running X display, then waits for Zenvitor to end.
'   Started any other way (as the installed product, or as the downloaded installer), it appends
'   its file name and arguments to the file named by ZENVITOR_STUB_LOG and exits with the code
'   in ZENVITOR_STUB_EXIT (0 when unset).
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module MainProduct
    Function Main(ByVal args As String()) As Integer
        If args.Length > 0 AndAlso (args(0) = "incremental" OrElse args(0) = "full") Then
            Using run As New UpdateRun(args(0) = "full", args.Contains("ad"), keep:=True)
                Console.WriteLine("Installed product: {0}", run.AppDir)
                Dim updater As Process = run.Start(run.CommandXml)
                updater.WaitForExit()
                Console.WriteLine("Zenvitor ended with {0}. Requests: {1}", updater.ExitCode, String.Join(", ", run.Requests))
                Threading.Thread.Sleep(1000)   ' the product that Zenvitor starts as it ends may still be starting
                Console.WriteLine(String.Join(vbLf, run.Starts))
                Return updater.ExitCode
            End Using
        End If
        Dim log As String = Environment.GetEnvironmentVariable("ZENVITOR_STUB_LOG")
        If Not String.IsNullOrEmpty(log) Then
            File.AppendAllText(log, Path.GetFileName(Reflection.Assembly.GetEntryAssembly().Location) & " " & String.Join(" ", args) & vbLf)
        End If
        Return CInt(Val(Environment.GetEnvironmentVariable("ZENVITOR_STUB_EXIT")))
    End Function
End Module

' One update as the main product sets it up: the installed product, the package, its server and the command XML.
Public Class UpdateRun
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "zenvitor-" & Path.GetRandomFileName())
    Public ReadOnly AppDir As String = Path.Combine(Root, "app")
    Public ReadOnly TempDir As String = Path.Combine(Root, "tmp")   ' the temp folder that Zenvitor sees
    Public ReadOnly LogFile As String = Path.Combine(Root, "starts.log")
    Public ReadOnly ExecutablePath As String = Path.Combine(AppDir, "Product.exe")
    Public ReadOnly Zip7Path As String = Path.Combine(AppDir, "7z")
    Public ReadOnly CommandXml As String = Path.Combine(Root, "command.xml")
    Public ReadOnly Package As Byte()
    Public ReadOnly DownloadURL As String
    Public ReadOnly Requests As New List(Of String)   ' "GET <path> <Range header>" of each request
    Public DroppedRequests As Integer = 0              ' how many first requests lose their connection unanswered
    Public IgnoreRange As Boolean = False              ' answers a Range request with the whole package (200)
    Public NoLength As Boolean = False                 ' sends the body chunked, without Content-Length
    Private ReadOnly m_Listener As New HttpListener()
    Private ReadOnly m_Keep As Boolean

    Public Sub New(ByVal full As Boolean, Optional ByVal ad As Boolean = False, Optional ByVal keep As Boolean = False)
        m_Keep = keep
        Directory.CreateDirectory(AppDir)
        Directory.CreateDirectory(TempDir)
        Dim self As String = Reflection.Assembly.GetExecutingAssembly().Location
        File.Copy(self, ExecutablePath)
        File.Copy("/usr/bin/7z", Zip7Path)
        If full Then
            Package = File.ReadAllBytes(self)
        Else
            Dim files As String = Path.Combine(Root, "package")
            Directory.CreateDirectory(Path.Combine(files, "data"))
            File.WriteAllText(Path.Combine(files, "readme.txt"), "Demo Product 2.0" & vbLf)
            Dim data(2000000) As Byte
            Call New Random().NextBytes(data)
            File.WriteAllBytes(Path.Combine(files, "data", "new.dat"), data)
            ZipFile.CreateFromDirectory(files, Path.Combine(Root, "package.zip"))
            Package = File.ReadAllBytes(Path.Combine(Root, "package.zip"))
        End If

        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        m_Listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        m_Listener.Start()
        m_Listener.BeginGetContext(AddressOf Serve, Nothing)
        DownloadURL = String.Format("http://127.0.0.1:{0}/update/package{1}", port, If(full, ".exe", ".zip"))

        Dim md5 As String
        Using hasher As Global.System.Security.Cryptography.MD5 = Global.System.Security.Cryptography.MD5.Create()
            md5 = BitConverter.ToString(hasher.ComputeHash(Package)).Replace("-", "")
        End Using
        Dim update As New XElement("Update",
            New XElement("DownloadURL", Base64(DownloadURL)),
            New XElement("ProductName", "Demo Product"),
            New XElement("AvalibleVersion", "2.0"),
            New XElement("InstalledVersion", "1.0"),
            New XElement("ExecutablePath", ExecutablePath),
            New XElement("Zip7Path", Zip7Path),
            New XElement("DisplayLanguageName", "English"),
            New XElement("DisplayLanguageCode", "en"),
            New XElement("InstallType", "silent"),
            New XElement("MD5", md5),
            New XElement("FullUpdate", If(full, 1, 0)))
        If ad Then update.Add(New XElement("Advertisement", Base64("<html><body><h2>Demo Product 2.0</h2><p>Now faster.</p></body></html>")))
        Dim texts As New Dictionary(Of String, String) From {
            {"software_update", "Software Update"}, {"button_cancel", "Cancel"},
            {"downloading_update", "Downloading update"}, {"confirm_cancel_version", "Cancel the update?"},
            {"update_failed", "The update failed."}, {"installing_updates", "Installing the update..."},
            {"confirm_close_to_update", "{0} will be closed to install the update."}}
        Dim lang As New XElement("Lang", texts.Select(Function(t) New XElement("item", New XAttribute("name", t.Key), t.Value)))
        Call New XElement("Zenvitor", update, lang).Save(CommandXml)
    End Sub

    Private Shared Function Base64(ByVal text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

    ' Serves the package, or from "Range: bytes=N-" on, the rest of it, at about 600 KB/s so that the progress shows.
    Private Sub Serve(ByVal result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = m_Listener.EndGetContext(result)
            m_Listener.BeginGetContext(AddressOf Serve, Nothing)
        Catch ex As Exception
            Return   ' stopped
        End Try
        Dim range As String = context.Request.Headers("Range")
        Dim response As HttpListenerResponse = context.Response
        SyncLock Requests
            Requests.Add(Trim("GET " & context.Request.Url.AbsolutePath & " " & range))
            If Requests.Count <= DroppedRequests Then
                response.Abort()
                Return
            End If
        End SyncLock
        Dim start As Integer = 0
        If Not String.IsNullOrEmpty(range) AndAlso Not IgnoreRange Then
            start = CInt(range.Substring(range.IndexOf("="c) + 1).Split("-"c)(0))
            If start >= Package.Length Then
                response.StatusCode = 416
                response.Close()
                Return
            End If
            response.StatusCode = 206
            response.Headers.Add("Content-Range", String.Format("bytes {0}-{1}/{2}", start, Package.Length - 1, Package.Length))
        End If
        If NoLength Then response.SendChunked = True Else response.ContentLength64 = Package.Length - start
        Try
            For offset As Integer = start To Package.Length - 1 Step 65536
                response.OutputStream.Write(Package, offset, Math.Min(65536, Package.Length - offset))
                Threading.Thread.Sleep(100)
            Next
            response.Close()
        Catch ex As Exception
            response.Abort()
        End Try
    End Sub

    ' Starts Zenvitor as the main product does: mono Zenvitor.exe with the command XML's path as its only argument.
    Public Function Start(ByVal ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenvitor.exe")}.Concat(args).Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.EnvironmentVariables("TMPDIR") = TempDir
        info.EnvironmentVariables("ZENVITOR_STUB_LOG") = LogFile
        Return Process.Start(info)
    End Function

    Public ReadOnly Property Starts() As String()
        Get
            Return If(File.Exists(LogFile), File.ReadAllLines(LogFile), New String() {})
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Close()
        If Not m_Keep Then Directory.Delete(Root, True)
    End Sub
End Class
