Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' Gives the tests a config folder of their own (credentials, contacts, trusted certificate) and
''' runs the portal stand-in behind a proxy port for the whole run.
''' </summary>
Public Class PortalFixture
    Implements IDisposable

    Public Const UserId As String = "0791234567"
    Public Const Password As String = "secret"
    ''' <summary>
    ''' A new folder under the temp path for each run; Dispose deletes it again.
    ''' </summary>
    Public ReadOnly ConfigHome As String = Path.Combine(Path.GetTempPath(), "xtrasms-tests-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Credentials As String = Path.Combine(ConfigHome, "xtrasms", "credentials.txt")
    Private ReadOnly _portal As Process
    Private ReadOnly _output As New List(Of String)

    Public Sub New()
        ' Set before any client or contacts code reads the application data folder, which Mono
        ' takes from XDG_CONFIG_HOME.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ConfigHome)
        Directory.CreateDirectory(Path.GetDirectoryName(Credentials))
        File.WriteAllLines(Credentials, {UserId, Password})

        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries one folder at a time to the first folder that holds
        ' stubs.
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' Makes the certificate that the portal loads at startup, and waits so that it exists
        ' before the portal starts.
        Process.Start("bash", Path.Combine(root, "stubs", "portal", "make-cert.sh")).WaitForExit()

        ' Binding port 0 lets the system pick a free port. The listener is stopped so that the
        ' portal can bind that port itself.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()

        ' The portal starts with a balance of 50 messages, which all tests in the run share.
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" {1} {2} 50 {3}", Path.Combine(root, "stubs", "portal", "bin", "Portal.exe"), UserId, Password, port))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        _portal = Process.Start(info)
        ' Output lines arrive on another thread, so the list is locked here and in Saw.
        AddHandler _portal.OutputDataReceived, Sub(s, e)
                                                   If e.Data IsNot Nothing Then SyncLock _output : _output.Add(e.Data) : End SyncLock
                                               End Sub
        _portal.BeginOutputReadLine()
        Assert.True(Saw("portal listening"), "the portal stand-in did not start")
        ' Every later WebRequest in this process goes through the portal as its proxy, so the
        ' clients' https requests reach it by CONNECT.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", port)
    End Sub

    ''' <summary>Whether the portal stand-in has printed a line holding text, waiting up to 10 s for it.</summary>
    Public Function Saw(ByVal text As String) As Boolean
        ' Polls 100 times with 100 ms sleeps. Lines from earlier tests count too, so a caller
        ' should look for text that only its own test produces.
        For i As Integer = 1 To 100
            SyncLock _output
                If _output.Exists(Function(line) line.Contains(text)) Then Return True
            End SyncLock
            Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the portal before deleting the folder, and with it the credentials, contacts and
        ' pictures written there.
        _portal.Kill()
        Directory.Delete(ConfigHome, True)
    End Sub
End Class

''' <summary>
''' xUnit creates one PortalFixture for every class marked Collection("portal") and runs their tests
''' one at a time, so those tests share one portal, balance and picture list.
''' </summary>
<CollectionDefinition("portal")>
Public Class PortalCollection
    Implements ICollectionFixture(Of PortalFixture)
End Class
