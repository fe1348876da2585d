' Synchronizes badge types, users with their photos, badges, groups and group memberships from a
' paged remote client into the local store by raising the base class's update and removal events.
' UpdateTables logs in through GetStatus, opens one database connection, then calls the Update
' functions in a fixed order so later steps can look up local ids written by earlier ones and
' reuse the raw badge list. Each Update function pages through its resource with
' GetAndCheckApiData, which runs the async client call synchronously, checks the status code in
' the body and retries some failures. Mapping functions turn JSON objects into the model types,
' and a successful full sync also reconciles removed records.
Imports System.Threading
Imports DataManagerBase
Imports System.Windows.Forms
Imports Telaeris.Utilities
Imports Telaeris.Models
Imports Newtonsoft.Json.Linq
Imports Nito.AsyncEx
Imports System.Data.Common

''' <summary>
''' SetSettings must succeed before any other call, because every request goes through _client,
''' which stays Nothing until valid settings arrive.
''' </summary>
Public Class DMPEntreDataManager
    Inherits cBaseDataManager

    Private Const UNKNOWN_REQUEST_ERROR = 1

    Private _sHostAddress As String
    Private _sHostPort As String
    Private _sUserName As String
    Private _sPassword As String
    ''' <summary>
    ''' Sent to the client as the page size and also used by GetAndCheckApiData to detect the last
    ''' page, so the two must agree: a page shorter than this ends paging.
    ''' </summary>
    Private _iPaginationSize As Integer = 1000
    ''' <summary>
    ''' Retries after the first attempt; with the default 3, a failing page is requested at most
    ''' four times.
    ''' </summary>
    Private _iRequestRetryCount As Integer = 3
    ''' <summary>
    ''' Pause before each retry; with the defaults, a page that keeps failing blocks the thread for
    ''' about 3 s in total before giving up.
    ''' </summary>
    Private _iRequestRetryOffset As Integer = 1000  ' In milliseconds

    ''' <summary>
    ''' Built only by SetSettings when the required settings are present; GetStatus reports a
    ''' settings error while it is Nothing.
    ''' </summary>
    Private _client As DMPEntreClient

#Region "Inherited Data Manager methods"

    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.DMP_ENTRE
    End Function

    ''' <summary>
    ''' Host, port, user name and password are required. If any of them is missing, or the host is
    ''' empty (no client can be built on it), no client is built and _client keeps whatever it
    ''' held before, which is Nothing on first use. Page size,
    ''' retry count and retry offset fall back to the field defaults when absent.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)

        MyBase.SetSettings(ht, dbConn)

        Dim bErrorFound As Boolean = False

        ' Indexing a missing key yields Nothing, which VB compares as equal to an empty string, so
        ' an absent host is flagged the same way as an empty one.
        If ht("dmp_entre_host_address") <> "" Then
            _sHostAddress = ht("dmp_entre_host_address")
        Else
            bErrorFound = True
        End If

        If ht.Contains("dmp_entre_host_port") Then
            _sHostPort = ht("dmp_entre_host_port")
        Else
            bErrorFound = True
        End If

        If ht.Contains("dmp_entre_user_name") Then
            _sUserName = ht("dmp_entre_user_name")
        Else
            bErrorFound = True
        End If

        If ht.Contains("dmp_entre_password") Then
            _sPassword = ht("dmp_entre_password")
        Else
            bErrorFound = True
        End If

        ' Hashtable values are Object; VB converts them to Integer on assignment, so a non-numeric
        ' stored value throws here.
        If ht.Contains("dmp_entre_pagination_size") Then
            _iPaginationSize = ht("dmp_entre_pagination_size")
        End If

        If ht.Contains("dmp_entre_retry_attempts") Then
            _iRequestRetryCount = ht("dmp_entre_retry_attempts")
        End If

        If ht.Contains("dmp_entre_retry_offset") Then
            _iRequestRetryOffset = ht("dmp_entre_retry_offset")
        End If

        If bErrorFound = False Then
            _client = New DMPEntreClient(_sHostAddress, _sHostPort, _sUserName, _sPassword, _iPaginationSize)
        End If

    End Sub

    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim setupForm As New frmDMPEntreDataManager
        Return setupForm.ShowDMPDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Logs in and turns the returned status code into a message in sErr. Only exceptions are
    ''' logged here; a non-OK status is returned as False and logged by the caller.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False

        Try
            ' AsyncContext.Run blocks the calling thread until the async Login completes; with
            ' _client Nothing the lambda throws and control goes to the Catch.
            Dim iStatusCode As Integer = AsyncContext.Run(Function() _client.Login())

            Select Case iStatusCode
                Case DMPEntreClient.STATUS_CODE_OK
                    bSuccess = True
                Case DMPEntreClient.STATUS_CODE_UNAUTHORIZED
                    sErr = "Unauthorized. Check Username And Password"
                Case DMPEntreClient.STATUS_CODE_NOT_FOUND
                    sErr = "Not Found. Check Host Address And Port"
                Case DMPEntreClient.STATUS_CODE_INTERNAL_SERVER_ERROR
                    sErr = "Internal Server Error"
                Case DMPEntreClient.STATUS_CODE_BAD_REQUEST
                    sErr = "Missing Request Body"
                Case Else
                    sErr = "Unknown Error"
            End Select

            Return bSuccess

        Catch ex As Exception
            ' A missing client surfaces as an exception from the lambda; this branch replaces its
            ' generic text with a hint about unset settings.
            If _client Is Nothing Then
                sErr = "Client Not Initialized Because Settings Are Unset"
            Else
                sErr = ex.Message
            End If
            RaiseLoggedEvent("DMP Entre Login Attempt Failed: " + sErr, Logging.LOG_TYPE.EXCEPTION)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Runs a full sync: everything fetched is pushed and then reconciled, and the first failing
    ''' step skips all later ones. Returns False if login or any step fails.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean

        RaiseLoggedEvent("Full Table Update Begin: ", Logging.LOG_TYPE.NOTIFY)

        Dim bIsFullSync As Boolean = True

        Dim swTimeElapsed As New Stopwatch

        Dim sLoginErrorMessage As String = ""
        swTimeElapsed.Start()
        Dim bLoginStatus = GetStatus(sLoginErrorMessage)
        If bLoginStatus = False Then
            RaiseLoggedEvent("Failed to Connect to DMP Entre: " + sLoginErrorMessage, Logging.LOG_TYPE.EXCEPTION)
            Return bLoginStatus
        Else
            swTimeElapsed.Stop()
            ' Captured now because the stopwatch is reset for the sync; e.g. 2345 ms is logged as
            ' 2.345 s, since / divides as floating point.
            Dim sSwElapsedLogin As String = "Login Time Elapsed:  " & (swTimeElapsed.ElapsedMilliseconds) / 1000 & " s"
            swTimeElapsed.Reset()
            Dim jUserBadgesList As List(Of JToken) = New List(Of JToken)

            swTimeElapsed.Start()

            ' Reuse DB connection. Otherwise the data manager will create a connection for every method that pushes data
            Dim conn As DbConnection = Nothing
            ' Opened once here; each Update function then sees a non-Nothing conn, so its own
            ' CheckAndCreateDbConnection returns False and closing is left to this method.
            CheckAndCreateDbConnection(conn)

            ' Order matters: UpdateBadges reads the users and badge_types mappings, and
            ' UpdateUserGroups reads the users and groups mappings plus the raw badges that
            ' UpdateBadges adds to jUserBadgesList and flags with valid?.
            If bLoginStatus = True Then
                bLoginStatus = UpdateBadgeTypes(bIsFullSync, conn)
            End If

            If bLoginStatus = True Then
                bLoginStatus = UpdateUsers(bIsFullSync, True, True, conn)
            End If

            If bLoginStatus = True Then
                bLoginStatus = UpdateBadges(jUserBadgesList, True, bIsFullSync, conn)
            End If

            If bLoginStatus = True Then
                bLoginStatus = UpdateGroups(bIsFullSync, conn)
            End If

            If bLoginStatus = True Then
                bLoginStatus = UpdateUserGroups(jUserBadgesList, bIsFullSync, conn)
            End If

            ' Reached after a failed step too, because the steps report failure through their
            ' return value.
            CheckAndCloseDbConnection(conn)

            swTimeElapsed.Stop()
            RaiseLoggedEvent(sSwElapsedLogin, Logging.LOG_TYPE.NOTIFY)
            RaiseLoggedEvent("Full Sync Time Elapsed:  " & (swTimeElapsed.ElapsedMilliseconds) / 1000 & " s", Logging.LOG_TYPE.NOTIFY)

            Return bLoginStatus
        End If

    End Function

#End Region

#Region "Update Functions for each data Type"

    ''' <summary>
    ''' Pages through user code profiles, maps each to a GroupData and pushes the whole set only
    ''' after all pages arrived; if any page fails nothing is pushed.
    ''' </summary>
    Private Function UpdateGroups(Optional bIsFullSync As Boolean = True, Optional conn As DbConnection = Nothing) As Boolean
        RaiseLoggedEvent("DMP Entre Update Groups", Logging.LOG_TYPE.WRITE)

        Dim lstGroups As List(Of BaseData) = New List(Of BaseData)
        Dim bShouldContinue As Boolean = True
        Dim bSuccess As Boolean = False
        Dim iPageNumber As Integer = 0
        Dim bConnInitiatedLocally As Boolean = False
        Dim bReconcileOperation As Boolean = True

        Try

            bConnInitiatedLocally = CheckAndCreateDbConnection(conn)

            While bShouldContinue
                iPageNumber = iPageNumber + 1
                ' bShouldContinue is passed ByRef and cleared by GetAndCheckApiData on a short
                ' page or a failed request, which ends the loop.
                Dim jUserGroupsList As List(Of JToken) = GetAndCheckApiData(AddressOf _client.GetUserCodeProfiles, "Groups", bShouldContinue, iPageNumber, 0)
                If jUserGroupsList Is Nothing Then
                    ' Empty message because GetAndCheckApiData or RetryRequest has already logged
                    ' the failure, and the Catch skips logging empty messages.
                    Throw New Exception("")
                End If
                ' Set per page, so it is True at the end only if no page failed; a later failure
                ' throws and the Catch resets it.
                bSuccess = True

                For Each jGroupData As JObject In jUserGroupsList
                    Dim uGroupData As GroupData = MapGroupDataFromJSON(jGroupData)
                    If uGroupData IsNot Nothing Then
                        lstGroups.Add(uGroupData)
                    End If
                Next
            End While

            If lstGroups.Count > 0 Then
                RaiseGroupsUpdated(lstGroups)
            End If

        Catch ex As Exception
            bSuccess = False
            If ex.Message <> "" Then
                RaiseLoggedEvent("Failed to Update Groups: " + ex.Message, Logging.LOG_TYPE.EXCEPTION)
            End If
        Finally
            If bConnInitiatedLocally Then
                CheckAndCloseDbConnection(conn)
            End If
        End Try

        ' Reconciliation runs only after every page succeeded, so GetDeletedRecords never receives
        ' a partial list.
        If bSuccess Then
            If bIsFullSync Then
                If bReconcileOperation Then
                    Dim lstRemovedGroups As List(Of BaseData) = GetDeletedRecords("groups", lstGroups, True, Nothing)
                    If lstRemovedGroups IsNot Nothing Then
                        If lstRemovedGroups.Count > 0 Then
                            RaiseGroupsRemoved(lstRemovedGroups)
                        End If
                    End If
                End If
            End If
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Badge formats come from a single request with page number 0, with no paging loop.
    ''' </summary>
    Private Function UpdateBadgeTypes(Optional bIsFullSync As Boolean = True, Optional conn As DbConnection = Nothing) As Boolean
        RaiseLoggedEvent("DMP Entre Update Badge Types", Logging.LOG_TYPE.WRITE)

        Dim bSuccess As Boolean = False
        Dim lstBadgeTypes As List(Of BaseData) = New List(Of BaseData)

        Dim bConnInitiatedLocally As Boolean = False

        Try
            bConnInitiatedLocally = CheckAndCreateDbConnection(conn)

            ' The False literal fills the ByRef page flag through a temporary, so the paging
            ' result is discarded.
            Dim jBadgeTypes As List(Of JToken) = GetAndCheckApiData(AddressOf _client.GetBadgeFormats, "Badge Types", False, 0, 0)
            If jBadgeTypes Is Nothing Then
                RaiseLoggedEvent("Failed to Update Badge Types: Unable to Fetch Badge Types", Logging.LOG_TYPE.EXCEPTION)
                ' Returning inside Try still runs the Finally, so a connection opened here is
                ' closed.
                Return False
            End If

            bSuccess = True
            For Each jBadgeTypeData As JObject In jBadgeTypes
                Dim uBadgeTypeData As BadgeTypeData = MapBadgeTypesFromJson(jBadgeTypeData)
                If uBadgeTypeData IsNot Nothing Then
                    lstBadgeTypes.Add(uBadgeTypeData)
                End If
            Next

            If lstBadgeTypes.Count > 0 Then
                RaiseBadgeTypesUpdated(lstBadgeTypes)
            End If

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Update Badge Types: " & ex.Message(), Logging.LOG_TYPE.EXCEPTION)
        Finally
            If bConnInitiatedLocally Then
                CheckAndCloseDbConnection(conn)
            End If
        End Try

        If bSuccess Then
            If bIsFullSync Then
                Dim lstRemovedBadgeTypes As List(Of BaseData) = GetDeletedRecords("badge_types", lstBadgeTypes, True, Nothing)
                If lstRemovedBadgeTypes IsNot Nothing Then
                    If lstRemovedBadgeTypes.Count > 0 Then
                        RaiseBadgeTypesRemoved(lstRemovedBadgeTypes)
                    End If
                End If
            End If
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Raw badge JSON from every page is appended to jBadgeList for UpdateUserGroups; with
    ''' bPushBadges False the list is still filled, but badges are neither pushed nor reconciled.
    ''' </summary>
    Private Function UpdateBadges(ByRef jBadgeList As List(Of JToken), Optional bPushBadges As Boolean = True, Optional bIsFullSync As Boolean = True, Optional conn As DbConnection = Nothing) As Boolean
        RaiseLoggedEvent("DMP Entre Update Badges", Logging.LOG_TYPE.SYSTEM)


        Dim bSuccess As Boolean = False
        Dim iPageNumber As Integer = 0
        Dim bShouldContinue As Boolean = True
        Dim bConnInitiatedLocally As Boolean = False
        Dim bReconcileOperation As Boolean = True
        Dim lstBadges As List(Of BaseData) = New List(Of BaseData)

        Try
            bConnInitiatedLocally = CheckAndCreateDbConnection(conn)

            While bShouldContinue
                iPageNumber = iPageNumber + 1
                Dim jBadges As List(Of JToken) = GetAndCheckApiData(AddressOf _client.GetBadges, "Badges", bShouldContinue, iPageNumber, 0)
                If jBadges Is Nothing Then
                    Throw New Exception("")
                End If
                ' The list holds the same JObject instances that are mapped below, so the valid?
                ' property MapBadgeDataFromJSON adds is visible later through jBadgeList.
                jBadgeList.AddRange(jBadges)
                bSuccess = True

                ' The external_id to local id mappings are reloaded for each page; badges whose
                ' person or format is not in these tables keep user_id or badge_type_id unset.
                Dim htUsers As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, conn, Nothing)
                Dim htBadgeTypes As Hashtable = GetTableMappingsIntoHashTable("badge_types", "external_id", False, conn, Nothing)

                For Each jBadgeData As JObject In jBadges
                    Dim uBadgeData As BadgeData = MapBadgeDataFromJSON(jBadgeData, htUsers, htBadgeTypes)
                    If uBadgeData IsNot Nothing Then
                        lstBadges.Add(uBadgeData)
                    End If
                Next
            End While

            If bPushBadges And lstBadges.Count > 0 Then
                RaiseBadgesUpdated(lstBadges)
            End If

        Catch ex As Exception
            bSuccess = False
            If ex.Message <> "" Then
                RaiseLoggedEvent("Failed to Update Badges: " & ex.Message(), Logging.LOG_TYPE.EXCEPTION)
            End If
        Finally
            If bConnInitiatedLocally Then
                CheckAndCloseDbConnection(conn)
            End If
        End Try

        If bSuccess Then
            If bIsFullSync Then
                If bPushBadges Then
                    If bReconcileOperation Then
                        Dim lstDeletedBadges As List(Of BaseData) = GetDeletedRecords("badges", lstBadges, True, Nothing)
                        If lstDeletedBadges IsNot Nothing Then
                            If lstDeletedBadges.Count > 0 Then
                                RaiseBadgesRemoved(lstDeletedBadges)
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Pages through personnel, building a user and, when a primary photo is present, a picture for
    ''' each person; users and pictures are pushed as separate lists, each gated by its own flag.
    ''' </summary>
    Private Function UpdateUsers(Optional bIsFullSync As Boolean = True, Optional bPushPhotos As Boolean = True, Optional bPushData As Boolean = True, Optional conn As DbConnection = Nothing) As Boolean
        RaiseLoggedEvent("DMP Entre Update Users", Logging.LOG_TYPE.WRITE)

        Dim bSuccess As Boolean = False
        Dim iPageNumber As Integer = 0
        Dim bShouldContinue As Boolean = True
        Dim lstPhotos As List(Of BaseData) = New List(Of BaseData)
        Dim lstUsers As List(Of BaseData) = New List(Of BaseData)
        Dim bConnInitiatedLocally As Boolean = False
        Dim bReconcileOperation = True

        Try
            bConnInitiatedLocally = CheckAndCreateDbConnection(conn)

            While bShouldContinue
                iPageNumber = iPageNumber + 1
                Dim jUsers As List(Of JToken) = GetAndCheckApiData(AddressOf _client.GetPersonnel, "Users", bShouldContinue, iPageNumber, 0)
                If jUsers Is Nothing Then
                    Throw New Exception("")
                End If
                bSuccess = True

                For Each jUserData As JObject In jUsers
                    Dim uUserData As UserData = MapUserFromJSON(jUserData)

                    If uUserData Is Nothing Then
                        ' Uses the raw JSON names because there is no UserData to read them from.
                        RaiseLoggedEvent("No User Built for : " + jUserData("firstName").ToString + " " + jUserData("lastName").ToString, Logging.LOG_TYPE.NOTIFY)
                    End If

                    lstUsers.Add(uUserData)

                    ' A missing or empty primaryIdPhoto only skips the picture; the user is still
                    ' added.
                    Dim jPictureData As JToken = jUserData("primaryIdPhoto")

                    If jPictureData IsNot Nothing AndAlso jPictureData.HasValues Then
                        ' Invalid base64 makes MapPictureData throw, which fails the whole users
                        ' update rather than just this person.
                        Dim uPictureData As PictureData = MapPictureData(jPictureData, uUserData)
                        If uPictureData IsNot Nothing Then
                            lstPhotos.Add(uPictureData)
                            ' Links the picture to its user; the picture shares the user's
                            ' external_id, as set in MapPictureData.
                            uUserData.lstDependencies.Add(New BaseDataDependency("user_id", uPictureData, ""))
                        End If
                    Else
                        RaiseLoggedEvent("No Image Data Available For: " + uUserData.first_name + " " + uUserData.last_name, Logging.LOG_TYPE.NOTIFY)
                    End If
                Next
            End While
            If bPushData And lstUsers.Count > 0 Then
                RaiseUsersUpdated(lstUsers, True, Nothing)
            End If

            If bPushPhotos And lstPhotos.Count > 0 Then
                RaisePicturesUpdated(lstPhotos)
            End If

        Catch ex As Exception
            bSuccess = False
            If ex.Message <> "" Then
                RaiseLoggedEvent("Failed to Update Users : " & ex.Message(), Logging.LOG_TYPE.EXCEPTION)
            End If
        Finally
            If bConnInitiatedLocally Then
                CheckAndCloseDbConnection(conn)
            End If
        End Try

        If bSuccess Then
            If bIsFullSync Then
                If bPushData Then
                    ' Pictures are reconciled only inside the user reconciliation, so removed
                    ' photos are raised only when both bPushData and bPushPhotos are set.
                    If bReconcileOperation Then
                        Dim lstDeletedUsers As List(Of BaseData) = GetDeletedRecords("users", lstUsers, True, Nothing)
                        If lstDeletedUsers IsNot Nothing Then
                            If lstDeletedUsers.Count > 0 Then
                                RaiseUsersRemoved(lstDeletedUsers)
                            End If
                        End If

                        If bSuccess Then
                            If bIsFullSync Then
                                If bPushPhotos Then
                                    If bReconcileOperation Then
                                        Dim lstDeletedPhotos As List(Of BaseData) = GetDeletedRecords("pictures", lstPhotos, True, Nothing)
                                        If lstDeletedPhotos IsNot Nothing Then
                                            If lstDeletedPhotos.Count > 0 Then
                                                RaisePicturesRemoved(lstDeletedPhotos)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds group memberships from the raw badges collected by UpdateBadges instead of a separate
    ''' request: each active badge contributes one link per user code profile it carries.
    ''' </summary>
    Private Function UpdateUserGroups(ByRef jBadgeList As List(Of JToken), Optional bIsFullSync As Boolean = True, Optional conn As DbConnection = Nothing) As Boolean
        RaiseLoggedEvent("DMP Entre Update User Groups", Logging.LOG_TYPE.WRITE)

        Dim lstUserGroups As List(Of BaseData) = New List(Of BaseData)
        Dim bSuccess As Boolean = False
        Dim htUsers As Hashtable = New Hashtable
        Dim htGroups As Hashtable = New Hashtable
        Dim lstDeletedUserGroups As List(Of BaseData) = New List(Of BaseData)
        Try
            ' Needs the caller's open connection; unlike the other Update functions it never opens
            ' its own.
            If conn Is Nothing Then
                RaiseLoggedEvent("Failed to Update User Groups: No Connection Initiated", Logging.LOG_TYPE.EXCEPTION)
                Return False
            End If

            htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, conn, Nothing)
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, Nothing)

            ' An empty badge list is only logged; processing goes on, and reconciliation then runs
            ' with an empty membership list.
            If jBadgeList Is Nothing Or jBadgeList.Count = 0 Then
                RaiseLoggedEvent("Failed to Update User Groups: No User Groups to Update ", Logging.LOG_TYPE.EXCEPTION)
            End If

            bSuccess = True

            For Each jBadgeData As JObject In jBadgeList
                ' Only badges that MapBadgeDataFromJSON flagged valid? True contribute, so
                ' memberships held only through expired, lost or otherwise invalid badges are
                ' absent from the list passed to reconciliation.
                If IsActiveBadge(jBadgeData) Then
                    Dim jUserGroupsProfile As JArray = jBadgeData("userCodeProfiles")
                    If jUserGroupsProfile IsNot Nothing AndAlso jUserGroupsProfile.HasValues Then
                        Dim jUserGroupsList As List(Of JToken) = jUserGroupsProfile.ToList
                        For Each jGroupUserData As JObject In jUserGroupsList
                            ' Pairs the profile id with the badge holder's person id; e.g. profile
                            ' 12 and person abc give the external id 12_abc.
                            Dim uGroupUserData As GroupUserData = MapGroupUsersDataFromJson(jGroupUserData("id"), jBadgeData("personUniqueId"), htUsers, htGroups)
                            If uGroupUserData IsNot Nothing Then
                                lstUserGroups.Add(uGroupUserData)
                            End If
                        Next
                    End If
                End If
            Next


            If lstUserGroups.Count > 0 Then
                RaiseGroupsUsersUpdated(lstUserGroups)
            End If


            ' bSuccess is always True at this point and bIsFullSync is not consulted, so removed
            ' memberships are reconciled on every call.
            If bSuccess Then
                lstDeletedUserGroups = GetDeletedRecords("groups_users", lstUserGroups, True, Nothing)
                If (lstDeletedUserGroups.Count > 0) Then
                    RaiseGroupsUsersRemoved(lstDeletedUserGroups)
                End If
            End If


        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Update User Groups " & ex.Message(), Logging.LOG_TYPE.EXCEPTION)
        End Try

        Return bSuccess
    End Function

#End Region

#Region "API Data Retrieval from DMP Entre"
    ''' <summary>
    ''' Fetches one page synchronously and returns its records, or Nothing after a final or
    ''' exhausted failure. With page size 1000, 2350 records arrive as 1000, 1000 and 350, and the
    ''' 350-record page clears bNextPage; with exactly 2000, a third, empty page ends paging.
    ''' </summary>
    Private Function GetAndCheckApiData(dClientRequest As DMPEntreClient.PageRequestDelegate, sResourceName As String, ByRef bNextPage As Boolean, Optional iPageNumber As Integer = 0, Optional iRetryCount As Integer = 0) As List(Of JToken)

        Dim sPageDetails As String = sResourceName + " Page " + iPageNumber.ToString + ": "
        Try
            Dim jResponse As JObject = AsyncContext.Run(Function() dClientRequest(iPageNumber))

            ' Throws ClientException for any non-OK statusCode in the body, before the response
            ' array is read.
            CheckResponseStatus(jResponse, iPageNumber, sResourceName)

            Dim PageData As List(Of JToken) = jResponse("response").ToList
            If PageData Is Nothing Then
                Throw New DMPEntreClient.ClientException(DMPEntreClient.STATUS_CODE_INTERNAL_SERVER_ERROR)
            End If

            ' bNextPage is only ever cleared here, never set, so the caller's initial True is what
            ' starts paging.
            If PageData.Count = 0 OrElse PageData.Count < _iPaginationSize Then
                bNextPage = False
            End If

            RaiseLoggedEvent(sPageDetails & PageData.Count & " Records Retrieved", Logging.LOG_TYPE.WRITE)
            Return PageData
        Catch ex As DMPEntreClient.ClientException
            ' Unauthorized and unrecognised codes are final; not found, internal server error and
            ' bad request are retried. Exceptions of other types are not caught here and reach the
            ' calling Update function's Catch.
            If ex.StatusCode <> UNKNOWN_REQUEST_ERROR AndAlso ex.StatusCode <> DMPEntreClient.STATUS_CODE_UNAUTHORIZED Then
                Return RetryRequest(dClientRequest, sResourceName, bNextPage, iPageNumber, iRetryCount)
            Else
                RaiseLoggedEvent(sPageDetails + " Request Failed", Logging.LOG_TYPE.EXCEPTION)
                bNextPage = False
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Mutually recursive with GetAndCheckApiData: each retry sleeps, then calls it again with the
    ''' count raised by one. With a retry count of 3 the sequence is first attempt, retries 1, 2 and
    ''' 3, then this log reporting 3 retries and Nothing.
    ''' </summary>
    Private Function RetryRequest(dClientRequest As DMPEntreClient.PageRequestDelegate, sResourceName As String, ByRef bNextPage As Boolean, iPageNumber As Integer, iRetryCount As Integer) As List(Of JToken)
        If iRetryCount < _iRequestRetryCount Then
            iRetryCount = iRetryCount + 1
            ' Thread.Sleep blocks the calling thread for the whole offset.
            Thread.Sleep(_iRequestRetryOffset) 'wait a tiny bit before trying again
            Return GetAndCheckApiData(dClientRequest, sResourceName, bNextPage, iPageNumber, iRetryCount)
        End If

        RaiseLoggedEvent(sResourceName + " Page " + iPageNumber.ToString + ": Request Failed After " + iRetryCount.ToString + " Retries", Logging.LOG_TYPE.EXCEPTION)
        Return Nothing
    End Function

#End Region

#Region "DMP JSON Data mapping to Internal Data Format"

    ' Group Details Present in the UserCodeProfileInfoResult
    Private Function MapGroupDataFromJSON(info As JObject) As GroupData
        ' A Nothing object gives Nothing, which UpdateGroups skips.
        Dim group As New GroupData
        If info IsNot Nothing Then
            group.external_id = info("id")
            group.name = info("profileName")
        Else
            Return Nothing
        End If

        Return group
    End Function


    ' Badge Type Details Present in the BadgeFormat
    Private Function MapBadgeTypesFromJson(info As JObject) As BadgeTypeData
        ' Expects a non-Nothing object; a Nothing one throws, which UpdateBadgeTypes' Catch turns
        ' into a failed update.
        Dim badgeType As New BadgeTypeData
        badgeType.external_id = info("id")
        badgeType.name = info("name")

        Return badgeType
    End Function

    ''' <summary>
    ''' employeeStatus is stored in external_data, and only the first phone number and first email
    ''' are used. ToString on a missing id or name field throws, failing the users update.
    ''' </summary>
    Private Function MapUserFromJSON(info As JObject) As UserData

        Dim user As New UserData

        If info Is Nothing Then
            Return Nothing
        End If

        user.external_id = info("id").ToString()

        user.external_data = info("employeeStatus").ToString()
        user.first_name = info("firstName").ToString()
        user.last_name = info("lastName").ToString()
        user.employee_no = info("employeeNumber").ToString()

        ' Address
        Dim jAddressInfo = CType(info("addresses"), JArray)
        If jAddressInfo IsNot Nothing AndAlso jAddressInfo.Count > 0 Then
            ParseUserMailingAddress(user, jAddressInfo)
        End If

        ' Phone Number
        Dim jPhoneNumberList As JArray = info("phoneNumbers")
        If jPhoneNumberList IsNot Nothing AndAlso jPhoneNumberList.Count > 0 Then
            user.telephone = jPhoneNumberList(0)("phoneNumber").ToString()
        End If

        ' Email
        Dim jEmailInfo As JArray = info("emailAddresses")
        If jEmailInfo IsNot Nothing AndAlso jEmailInfo.Count > 0 Then
            user.email = jEmailInfo(0)("emailAddress").ToString()
        End If

        Return user
    End Function

    ''' <summary>
    ''' Takes the first HOME address, or the last entry if none is HOME. E.g. WORK, HOME, MAIL stops
    ''' at HOME; WORK, MAIL ends with MAIL because it is the last index; a lone HOME stops at once.
    ''' </summary>
    Private Sub ParseUserMailingAddress(ByRef data As UserData, jAddressInfo As JArray)
        For Each jAddress As JObject In jAddressInfo
            ' IndexOf finds the entry by reference, so it yields this entry's own position in the
            ' array.
            If CStr(jAddress("addressType")) = "HOME" Or jAddressInfo.IndexOf(jAddress) = jAddressInfo.Count - 1 Then
                data.address_line_1 = CStr(jAddress("addressLine1"))
                data.address_line_2 = CStr(jAddress("addressLine2"))
                data.address_city = CStr(jAddress("city"))
                data.state = CStr(jAddress("state"))
                data.address_zip = CStr(jAddress("postalCode"))
                If CStr(jAddress("addressType")) = "HOME" Then
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The picture reuses its owner's external_id, so pictures match users by id; invalid base64
    ''' throws FormatException.
    ''' </summary>
    Private Function MapPictureData(jPictureData As JObject, userData As UserData) As PictureData
        Dim pictureInfo As New PictureData
        pictureInfo.external_id = userData.external_id
        pictureInfo.picture = Convert.FromBase64String(jPictureData("base64Photo").ToString())

        Return pictureInfo
    End Function

    ''' <summary>
    ''' Also writes a valid? flag into the source JObject, which IsActiveBadge reads later;
    ''' JObject.Add throws if the property already exists, so each badge object can be mapped only
    ''' once.
    ''' </summary>
    Private Function MapBadgeDataFromJSON(ByRef jBadgeData As JObject, htUsers As Hashtable, htBadgeTypes As Hashtable) As BadgeData

        Dim badge As New BadgeData
        Dim sUserExternalId As String = jBadgeData("personUniqueId").ToString()
        If jBadgeData IsNot Nothing Then
            badge.external_id = jBadgeData("id").ToString()
            badge.badge_no = jBadgeData("cardNum").ToString()
            ' Local user id from the users table; left unset when the person is not there yet.
            If htUsers.ContainsKey(sUserExternalId) Then
                badge.user_id = CInt(htUsers(sUserExternalId))
            End If

            ' Empty dates leave the field unset; Convert.ToDateTime parses with the current
            ' culture.
            If jBadgeData("effectiveDate").ToString <> "" Then
                badge.activation_date = Convert.ToDateTime(jBadgeData("effectiveDate").ToString)
            End If
            If jBadgeData("expirationDate").ToString <> "" Then
                badge.expiration_date = Convert.ToDateTime(jBadgeData("expirationDate").ToString)
            End If

            ' Both the validity text and the expiration decide the message; an empty message means
            ' valid.
            badge.invalid = GetBadgeInvalidMessage(jBadgeData("validity").ToString, jBadgeData("expirationDate").ToString)

            jBadgeData.Add("valid?", badge.invalid.Length = 0)

            If jBadgeData("badgeFormat") IsNot Nothing AndAlso jBadgeData("badgeFormat").HasValues Then
                Dim sBadgeTypeId As String = jBadgeData("badgeFormat")("id").ToString
                If htBadgeTypes.Contains(sBadgeTypeId) Then
                    badge.badge_type_id = CInt(htBadgeTypes(sBadgeTypeId))
                End If

            End If
        Else
            Return Nothing
        End If

        Return badge
    End Function

    Private Function MapGroupUsersDataFromJson(sGroupExternalId As String, sUserExternalId As String, htUsers As Hashtable, htGroups As Hashtable) As BaseData
        Try
            Dim groupUser As New GroupUserData
            groupUser.external_id = sGroupExternalId + "_" + sUserExternalId

            ' Ids missing from either table leave user_id or group_id unset rather than dropping
            ' the link.
            If htUsers IsNot Nothing Then
                If htUsers.ContainsKey(sUserExternalId) Then
                    groupUser.user_id = htUsers.Item(sUserExternalId)
                End If
            End If

            If htGroups IsNot Nothing Then
                If htGroups.ContainsKey(sGroupExternalId) Then
                    groupUser.group_id = htGroups.Item(sGroupExternalId)
                End If
            End If

            Return groupUser
        Catch ex As Exception
            RaiseLoggedEvent("Error Occued in Groups Users mapping!" & ex.Message, Logging.LOG_TYPE.EXCEPTION)
            Return Nothing
        End Try

    End Function
#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Returns True only when it opened a new connection, telling the caller it owns that
    ''' connection and must close it; a passed-in connection is used as is and left open.
    ''' </summary>
    Private Function CheckAndCreateDbConnection(ByRef conn As DbConnection) As Boolean
        If conn Is Nothing Then
            Dim sDbCon As String = ""
            conn = g_dbConn.CreateDbConnection(sDbCon)
            conn.Open()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sets the caller's variable to Nothing whenever it was non-Nothing; a connection already
    ''' closed is not disposed.
    ''' </summary>
    Private Sub CheckAndCloseDbConnection(ByRef conn As DbConnection)
        If conn IsNot Nothing Then
            If conn.State <> Data.ConnectionState.Closed Then
                conn.Close()
                conn.Dispose()
            End If
            conn = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reads statusCode from the JSON body. OK returns; each known failure is logged with its hint
    ''' and thrown as ClientException with that code; anything else is logged and thrown as
    ''' UNKNOWN_REQUEST_ERROR so it is not retried.
    ''' </summary>
    Private Sub CheckResponseStatus(jResponse As JObject, iPageNumber As Integer, sResourceName As String)
        Dim iResponseStatusCode As Integer = jResponse("statusCode")
        Dim sErrorMessage As String = sResourceName + " Page " + iPageNumber.ToString + " Request Failed: "
        Select Case iResponseStatusCode

            Case DMPEntreClient.STATUS_CODE_UNAUTHORIZED
                RaiseLoggedEvent(sErrorMessage + "Unauthorized. Check Username And Password", Logging.LOG_TYPE.EXCEPTION)

            Case DMPEntreClient.STATUS_CODE_NOT_FOUND
                RaiseLoggedEvent(sErrorMessage + "Not Found. Check Host Address And Port", Logging.LOG_TYPE.EXCEPTION)

            Case DMPEntreClient.STATUS_CODE_INTERNAL_SERVER_ERROR
                RaiseLoggedEvent(sErrorMessage + "Internal Server Error", Logging.LOG_TYPE.EXCEPTION)

            Case DMPEntreClient.STATUS_CODE_BAD_REQUEST
                RaiseLoggedEvent(sErrorMessage + "Missing Request Body", Logging.LOG_TYPE.EXCEPTION)

            Case DMPEntreClient.STATUS_CODE_OK
                Return
            Case Else
                RaiseLoggedEvent(sErrorMessage + "Unknown Request Error", Logging.LOG_TYPE.EXCEPTION)
                iResponseStatusCode = UNKNOWN_REQUEST_ERROR
        End Select
        If iResponseStatusCode <> DMPEntreClient.STATUS_CODE_OK Then
            Throw New DMPEntreClient.ClientException(iResponseStatusCode)
        End If

    End Sub

    ''' <summary>
    ''' Expiration is checked first and wins over validity: an Active badge past its expiration
    ''' still gets the expiration message. Active, and any unrecognised validity, give an empty
    ''' string, meaning valid. E.g. validity Lost with no expiration gives BADGE MARKED AS LOST.
    ''' </summary>
    Private Function GetBadgeInvalidMessage(sBadgeValidity As String, sExpiration As String) As String
        If sExpiration <> "" AndAlso NullToDate(sExpiration) < DateTime.Now Then
            Return "EXPIRATION DATE EXCEEDED: " & NullToDate(sExpiration)
        End If

        Select Case sBadgeValidity
            Case "Active"
                Return ""

            Case "Deleted"
                Return "BADGE DELETED"

            Case "Destroyed"
                Return "BADGE DESTROYED"

            Case "Inactive"
                Return "BADGE INACTIVE"

            Case "Lost"
                Return "BADGE MARKED AS LOST"

            Case "Stolen"
                Return "BADGE MARKED AS STOLEN"

            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Reads the flag added by MapBadgeDataFromJSON, so it depends on the badge having passed
    ''' through UpdateBadges' mapping first.
    ''' </summary>
    Private Function IsActiveBadge(jBadgeData As JObject) As Boolean
        Return jBadgeData("valid?")
    End Function

#End Region

End Class
