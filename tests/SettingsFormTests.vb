Imports DMPEntreDataManagerPlugin

''' <summary>
''' These tests drive the real settings dialog from within its own message loop by way of
''' Application.Idle, against the shared server.
''' </summary>
Public Class SettingsFormTests
    Implements IClassFixture(Of EntreServerFixture)

    Private ReadOnly _server As EntreServerFixture

    Public Sub New(server As EntreServerFixture)
        _server = server
    End Sub

    ''' <summary>
    ''' Opens the settings dialog through ShowSettingsForm and runs work on the form once it is shown
    ''' and idle; the form is closed afterwards unless work closed it, and work's failure is rethrown.
    ''' </summary>
    Private Shared Function ShowSettings(dataManager As DMPEntreDataManager, work As Action(Of Form)) As DialogResult
        ' An exception thrown by work inside the message loop is kept here and rethrown once
        ' ShowSettingsForm returns, so a failed assertion fails the test.
        Dim failure As Exception = Nothing
        ' The variable is declared before the lambda so the lambda can name itself and unregister.
        Dim onIdle As EventHandler = Nothing
        onIdle = Sub()
                     Dim form As Form = Application.OpenForms("frmDMPEntreDataManager")
                     ' Idle can fire before the form exists or is visible; in that case the
                     ' handler stays registered and waits for a later idle.
                     If form Is Nothing OrElse Not form.Visible Then Return
                     ' The handler is removed before work runs, because work's clicks and edits
                     ' raise further idle events and work must run only once.
                     RemoveHandler Application.Idle, onIdle
                     Try
                         work(form)
                     Catch ex As Exception
                         failure = ex
                     Finally
                         ' A click that set DialogResult, such as OK, has already ended the
                         ' dialog; otherwise Close ends it so that ShowSettingsForm returns
                         ' instead of waiting, and a closed modal form reports Cancel.
                         If form.DialogResult = DialogResult.None Then form.Close()
                     End Try
                 End Sub
        AddHandler Application.Idle, onIdle
        ' Assigning to the function name sets the result but still lets the rethrow below run.
        ShowSettings = dataManager.ShowSettingsForm()
        If failure IsNot Nothing Then Throw failure
    End Function

    <Fact>
    Public Sub OpensWithTheStoredSettingsAndHandsBackTheEditedOnes()
        Dim htSettings As Hashtable = _server.Settings()
        htSettings("dmp_entre_retry_offset") = 600
        Dim dataManager As DMPEntreDataManager = EntreServerFixture.Manager(htSettings)
        Dim sShown As String = Nothing
        ' Reads the fields the dialog filled from m_htSettings, then edits two of them and clicks
        ' OK; the assertions after it check both the loading and the saving.
        Assert.Equal(DialogResult.OK, ShowSettings(dataManager, Sub(form)
                                                                   sShown = String.Join(" ", form.Controls("txtHostAddress").Text, form.Controls("txtHostPort").Text, form.Controls("txtUserName").Text, CType(form.Controls("nudRetryOffset"), NumericUpDown).Value)
                                                                   form.Controls("txtUserName").Text = "operator"
                                                                   CType(form.Controls("nudRetryAttempts"), NumericUpDown).Value = 5
                                                                   CType(form.Controls("btnOK"), Button).PerformClick()
                                                               End Sub))
        Assert.Equal("http://127.0.0.1 " & _server.Port & " admin 600", sShown)
        Assert.Equal("operator", dataManager.m_htSettings("dmp_entre_user_name"))
        ' NumericUpDown.Value is a Decimal, so the stored attempt count is the Decimal 5; an
        ' Integer 5 would not compare equal.
        Assert.Equal(5D, dataManager.m_htSettings("dmp_entre_retry_attempts"))
        ' A field the test did not edit is handed back with the value it had.
        Assert.Equal("http://127.0.0.1", dataManager.m_htSettings("dmp_entre_host_address"))
    End Sub

    <Fact>
    Public Sub DefaultsFillTheFields()
        Dim sShown As String = Nothing
        ShowSettings(EntreServerFixture.Manager(_server.Settings()), Sub(form)
                                                                        CType(form.Controls("btnDefaults"), Button).PerformClick()
                                                                        sShown = String.Join("|", form.Controls("txtHostAddress").Text, form.Controls("txtHostPort").Text, form.Controls("txtUserName").Text)
                                                                    End Sub)
        ' Defaults leaves the host address empty, sets port 8080 and user admin.
        Assert.Equal("|8080|admin", sShown)
    End Sub

    <Fact>
    Public Sub TestConnectNeedsAHostThenReportsTheConnection()
        Dim sShown As New List(Of String)
        ShowSettings(EntreServerFixture.Manager(_server.Settings()), Sub(form)
                                                                        ' With an empty host address, Test Connect reports
                                                                        ' the missing host; once the address is restored,
                                                                        ' the port still in its field comes from Settings
                                                                        ' and reaches the server, whose success text
                                                                        ' EndsWith allows to carry a prefix.
                                                                        form.Controls("txtHostAddress").Text = ""
                                                                        CType(form.Controls("btnTestConnect"), Button).PerformClick()
                                                                        sShown.Add(form.Controls("lblStatus").Text)
                                                                        form.Controls("txtHostAddress").Text = "http://127.0.0.1"
                                                                        CType(form.Controls("btnTestConnect"), Button).PerformClick()
                                                                        sShown.Add(form.Controls("lblStatus").Text)
                                                                    End Sub)
        Assert.Equal("Please enter host name", sShown(0))
        Assert.EndsWith("Connection Success!", sShown(1))
    End Sub

End Class
