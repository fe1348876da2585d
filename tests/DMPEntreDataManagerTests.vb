Imports DMPEntreDataManagerPlugin
Imports Newtonsoft.Json.Linq
Imports Nito.AsyncEx

''' <summary>
''' Each test runs on a new instance, so it gets its own store file name and rewrites the sample
''' data to the one server process the class fixture shares among the tests of this class.
''' </summary>
Public Class DMPEntreDataManagerTests
    Implements IClassFixture(Of EntreServerFixture)

    Private ReadOnly _server As EntreServerFixture
    ''' <summary>
    ''' The file does not exist until a sync first saves to it, so Store may only be called after a
    ''' sync.
    ''' </summary>
    Private ReadOnly _sStoreFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".json")

    Public Sub New(server As EntreServerFixture)
        _server = server
        ' Rewriting the sample here undoes what an earlier test left in the shared data file, such
        ' as trimmed records or unreadable text.
        _server.WriteData(EntreServerFixture.Sample())
    End Sub

    ''' <summary>
    ''' A new manager, and so a new cDb, is built on each call; cDb reads the store file in its
    ''' constructor, so a second sync starts from what the first one saved.
    ''' </summary>
    Private Function Sync(Optional htSettings As Hashtable = Nothing) As Boolean
        Return EntreServerFixture.Manager(If(htSettings, _server.Settings()), _sStoreFile).UpdateTables(Nothing)
    End Function

    Private Function Store() As JObject
        Return JObject.Parse(File.ReadAllText(_sStoreFile))
    End Function

    <Fact>
    Public Sub GetStatusWithoutSettingsSaysSo()
        Dim sErr As String = ""
        ' SetSettings is never called on this manager, so it has no settings at all.
        Assert.False(New DMPEntreDataManager().GetStatus(sErr))
        Assert.Equal("Client Not Initialized Because Settings Are Unset", sErr)
    End Sub

    <Fact>
    Public Sub GetStatusChecksTheCredentials()
        Dim sErr As String = ""
        Assert.True(EntreServerFixture.Manager(_server.Settings()).GetStatus(sErr))
        ' Settings("wrong") sends a different password, so the server's Authorization check fails
        ' and it answers 401.
        Assert.False(EntreServerFixture.Manager(_server.Settings("wrong")).GetStatus(sErr))
        Assert.Equal("Unauthorized. Check Username And Password", sErr)
    End Sub

    <Fact>
    Public Sub UpdateTablesStoresEverythingThenRemovesWhatTheServerDropped()
        Assert.True(Sync())
        Dim jStore As JObject = Store()
        ' The table names pair by position with the expected counts; each stored table is a JSON
        ' object keyed by external_id, so Count gives the number of records it holds.
        Assert.Equal({2, 3, 2, 4, 2, 3}, {"badge_types", "users", "pictures", "badges", "groups", "groups_users"}.Select(Function(sTable) jStore(sTable).Count()))
        ' The badge's user_id must equal the local id the user got in the same sync; cDb writes
        ' that id into dependent records when it saves the user.
        Assert.Equal(CInt(jStore("users")("person-3")("id")), CInt(jStore("badges")("3")("user_id")))
        Assert.Equal(CInt(jStore("badge_types")("2")("id")), CInt(jStore("badges")("3")("badge_type_id")))
        Assert.Equal(CInt(jStore("users")("person-3")("id")), CInt(jStore("pictures")("person-3")("user_id")))

        Dim jData As JObject = EntreServerFixture.Sample()
        ' Dropping the first person and the first badge must remove that user along with its
        ' picture and memberships, and the badge, from the store.
        jData("personnel")(0).Remove()
        jData("badges")(0).Remove()
        _server.WriteData(jData)
        Assert.True(Sync())
        jStore = Store()
        ' These comparisons depend on order: JObject keeps its properties in insertion order, and
        ' removal leaves the remaining ones in place.
        Assert.Equal({"person-2", "person-3"}, jStore("users").Cast(Of JProperty).Select(Function(p) p.Name))
        Assert.Equal({"person-3"}, jStore("pictures").Cast(Of JProperty).Select(Function(p) p.Name))
        Assert.Equal({"2", "3", "4"}, jStore("badges").Cast(Of JProperty).Select(Function(p) p.Name))
        Assert.Equal({"10_person-3"}, jStore("groups_users").Cast(Of JProperty).Select(Function(p) p.Name))
    End Sub

    <Fact>
    Public Sub PagesSmallerThanTheDataStillBringEveryRecord()
        Dim htSettings As Hashtable = _server.Settings()
        ' With one record per page, the manager has to keep requesting further pages; the server's
        ' Skip and Take return an empty page once the data runs out.
        htSettings("dmp_entre_pagination_size") = 1
        Assert.True(Sync(htSettings))
        Dim jStore As JObject = Store()
        Assert.Equal({3, 4, 2}, {"users", "badges", "groups"}.Select(Function(sTable) jStore(sTable).Count()))
    End Sub

    <Fact>
    Public Sub AFailingPageIsRetriedThenFailsTheSyncWithoutRemovingAnything()
        Assert.True(Sync())
        Dim sStored As String = File.ReadAllText(_sStoreFile)
        ' The server parses the data file on each request, so every data route now answers 500,
        ' while login and logout, which do not read the file, still succeed.
        File.WriteAllText(_server.DataFile, "{ not json")
        Dim htSettings As Hashtable = _server.Settings()
        htSettings("dmp_entre_retry_attempts") = 2
        htSettings("dmp_entre_retry_offset") = 10
        ' The stub's RaiseLoggedEvent writes to the console, so capturing Console.Out lets the
        ' test read the log; Finally restores the console even when the assertion fails.
        Dim log As New StringWriter
        Dim stdout As TextWriter = Console.Out
        Console.SetOut(log)
        Try
            Assert.False(Sync(htSettings))
        Finally
            Console.SetOut(stdout)
        End Try
        Assert.Contains("Request Failed After 2 Retries", log.ToString())
        ' The store must be unchanged: a failed sync may not remove the records it could not
        ' fetch.
        Assert.Equal(sStored, File.ReadAllText(_sStoreFile))
    End Sub

    <Fact>
    Public Sub ExpiredOrLostBadgesAreInvalidAndGiveNoMembership()
        Assert.True(Sync())
        Dim jStore As JObject = Store()
        ' An empty invalid text marks a valid badge; the expiry reason is matched only by its
        ' start because the rest of the text varies.
        Assert.Equal("", CStr(jStore("badges")("1")("invalid")))
        Assert.Equal("BADGE MARKED AS LOST", CStr(jStore("badges")("2")("invalid")))
        Assert.StartsWith("EXPIRATION DATE EXCEEDED", jStore("badges")("3")("invalid").ToString())
        ' Only these three memberships are stored, and in this order.
        Assert.Equal({"10_person-1", "11_person-1", "10_person-3"}, jStore("groups_users").Cast(Of JProperty).Select(Function(p) p.Name))
    End Sub

    <Fact>
    Public Sub TheHomeAddressWinsElseTheLastOne()
        Assert.True(Sync())
        Dim jUsers As JToken = Store()("users")
        ' Person-1's line must be the home address, and person-2's the last address given.
        Assert.Equal("2 Home Road", CStr(jUsers("person-1")("address_line_1")))
        Assert.Equal("PO Box 6", CStr(jUsers("person-2")("address_line_1")))
    End Sub

    <Fact>
    Public Sub LogoutChecksTheCredentials()
        ' AsyncContext.Run runs the asynchronous Logout to completion and returns its result, the
        ' HTTP status; the server answers 200 only when the Basic credentials match.
        Assert.Equal(200, AsyncContext.Run(Function() New DMPEntreClient("http://127.0.0.1", _server.Port, "admin", "pass", 1000).Logout()))
        Assert.Equal(401, AsyncContext.Run(Function() New DMPEntreClient("http://127.0.0.1", _server.Port, "admin", "wrong", 1000).Logout()))
    End Sub

End Class
