Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports DMPEntreDataManagerPlugin
Imports Newtonsoft.Json.Linq
Imports Telaeris.Utilities

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the server stand-in (stubs/EntreServer) on a free port with its own data file, as the
''' README starts it, and builds data managers the way the host joins them.
''' </summary>
Public Class EntreServerFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    ''' <summary>
    ''' GetTempFileName already creates the file, empty; the server reads it on each request, so
    ''' data has to be written before any sync.
    ''' </summary>
    Public ReadOnly DataFile As String = Path.GetTempFileName()
    Private ReadOnly _server As Process

    Public Sub New()
        ' Binding to port 0 lets the system choose a free port; the probe is stopped so that the
        ' server process can bind the same port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim info As New ProcessStartInfo("mono", String.Join(" ", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EntreServer.exe"), Port, DataFile, "admin", "pass"))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        _server = Process.Start(info)
        ' Blocks until the server has started listening, so that no test connects before it is
        ' ready.
        _server.StandardOutput.ReadLine() ' the line saying it listens
    End Sub

    Public Shared Function Sample() As JObject
        Return JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-data.json")))
    End Function

    Public Sub WriteData(jData As JObject)
        File.WriteAllText(DataFile, jData.ToString())
    End Sub

    ''' <summary>
    ''' Returns a new table on each call, so a test that adds retry or paging keys does not change
    ''' the settings of other tests.
    ''' </summary>
    Public Function Settings(Optional sPassword As String = "pass") As Hashtable
        Return New Hashtable From {{"dmp_entre_host_address", "http://127.0.0.1"}, {"dmp_entre_host_port", Port.ToString()},
            {"dmp_entre_user_name", "admin"}, {"dmp_entre_password", sPassword}}
    End Function

    Public Shared Function Manager(htSettings As Hashtable, Optional sStoreFile As String = Nothing) As DMPEntreDataManager
        Dim dataManager As New DMPEntreDataManager
        ' Without a store file, each manager gets a new temporary file of its own, so status and
        ' form tests share no store.
        dataManager.SetSettings(htSettings, New cDb(If(sStoreFile, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".json"))))
        Return dataManager
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs once after the last test of the class: it stops the server process, then deletes
        ' its data file.
        _server.Kill()
        File.Delete(DataFile)
    End Sub
End Class
