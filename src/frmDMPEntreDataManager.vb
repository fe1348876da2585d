' Edits the connection options for a DMP Entre data manager in a modal dialog, keeping them in a
' Hashtable keyed by "dmp_entre_*" names. ShowDMPDataSetup passes in the caller's table and
' database handle. Load copies the table into the controls, using defaults for missing keys, then
' builds a new table from the controls and hands it to a test DMPEntreDataManager. The test button
' validates the text fields, refreshes the manager's settings and reports GetStatus. OK rebuilds
' the table, and the caller gets back whatever table m_htOptions holds when the dialog closes.
Imports System.Windows.Forms
Imports System.Net.Http
Imports Telaeris.Utilities
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Telaeris.Models

Partial Public Class frmDMPEntreDataManager
    Const DEFAULT_DMP_ENTRE_PORT = "8080"
    Const DEFAULT_DMP_ENTRE_USER_NAME = "admin"
    Const DEFAULT_DMP_ENTRE_PASSWORD = "pass"
    ''' <summary>
    ''' BuildOptionsHashTable replaces this with a new Hashtable, so after Load it no longer refers
    ''' to the caller's table.
    ''' </summary>
    Dim m_htOptions As Hashtable
    Dim m_dbConn As cDb = Nothing
    Dim m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Created on first use and then reused; each test reconfigures it through SetSettings with the
    ''' current control values.
    ''' </summary>
    Dim _testDMPEntreDataManager As DMPEntreDataManager = Nothing

    Private Sub frmDMPEntreDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' With no table supplied, the controls keep their designer values, and the test manager is
        ' still configured below.
        If Not m_htOptions Is Nothing Then
            If m_htOptions.ContainsKey("dmp_entre_host_address") Then
                txtHostAddress.Text = m_htOptions("dmp_entre_host_address")
            Else
                txtHostAddress.Text = ""
            End If

            If m_htOptions.ContainsKey("dmp_entre_host_port") Then
                txtHostPort.Text = m_htOptions("dmp_entre_host_port")
            Else
                txtHostPort.Text = DEFAULT_DMP_ENTRE_PORT
            End If

            If m_htOptions.ContainsKey("dmp_entre_user_name") Then
                txtUserName.Text = m_htOptions("dmp_entre_user_name")
            Else
                txtUserName.Text = DEFAULT_DMP_ENTRE_USER_NAME
            End If

            If m_htOptions.ContainsKey("dmp_entre_password") Then
                txtPassword.Text = m_htOptions("dmp_entre_password")
            Else
                txtPassword.Text = DEFAULT_DMP_ENTRE_PASSWORD
            End If

            If m_htOptions.ContainsKey("dmp_entre_pagination_size") Then
                ' NumericUpDown.Value throws if the stored value is outside the control's Minimum
                ' and Maximum.
                nudUsersPerQuery.Value = m_htOptions("dmp_entre_pagination_size")
            Else
                nudUsersPerQuery.Value = 1000
            End If

            If m_htOptions.ContainsKey("dmp_entre_retry_attempts") Then
                nudRetryAttempts.Value = m_htOptions("dmp_entre_retry_attempts")
            Else
                nudRetryAttempts.Value = 3
            End If

            If m_htOptions.ContainsKey("dmp_entre_retry_offset") Then
                nudRetryOffset.Value = m_htOptions("dmp_entre_retry_offset")
            Else
                nudRetryOffset.Value = 1000
            End If

        End If
        m_bLoadingForm = False
        ' Replaces m_htOptions with a table built from the controls just filled, so defaulted
        ' settings become explicit entries.
        CreateOrLoadTestConnect()
    End Sub

    ''' <summary>
    ''' Success shows a green bold label and failure shows red regular text on the default
    ''' background; both messages are prefixed with the current time.
    ''' </summary>
    Private Sub ReportStatus(bStatus As Boolean, sStatus As String)
        Me.lblStatus.Text = Now.ToLongTimeString & " : " & sStatus
        If bStatus = True Then
            Me.lblStatus.BackColor = System.Drawing.Color.LightGreen
            Me.lblStatus.ForeColor = System.Drawing.Color.Black
            lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Bold)
        Else
            Me.lblStatus.BackColor = Color.Empty
            Me.lblStatus.ForeColor = System.Drawing.Color.Red
            lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Regular)
        End If
    End Sub

    Private Sub CreateOrLoadTestConnect()
        ' if _testDMPEntreDataManager isn't initialized yet, initialize it
        If _testDMPEntreDataManager Is Nothing Then
            _testDMPEntreDataManager = New DMPEntreDataManager()
        End If
        ' The settings are rebuilt before each SetSettings so the manager sees the current edits
        ' even if OK was never pressed.
        Me.BuildOptionsHashTable()
        _testDMPEntreDataManager.SetSettings(m_htOptions, m_dbConn)
    End Sub


    Private Sub BuildOptionsHashTable()
        m_htOptions = New Hashtable
        m_htOptions("dmp_entre_host_address") = txtHostAddress.Text
        m_htOptions("dmp_entre_host_port") = txtHostPort.Text
        m_htOptions("dmp_entre_user_name") = txtUserName.Text
        m_htOptions("dmp_entre_password") = txtPassword.Text
        m_htOptions("dmp_entre_pagination_size") = nudUsersPerQuery.Value
        m_htOptions("dmp_entre_retry_attempts") = nudRetryAttempts.Value
        m_htOptions("dmp_entre_retry_offset") = nudRetryOffset.Value
    End Sub


    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        Dim Message As String = ""
        ' Only the four text boxes are checked, because the numeric settings always come from the
        ' up-down controls.
        If Me.CheckInputFields = True Then
            Me.CreateOrLoadTestConnect()
            lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Regular)
            lblStatus.BackColor = Color.White
            lblStatus.Text = Now.ToLongTimeString & " : Connecting..."
            ' GetStatus fills Message, which is shown below the failure line.
            If Me._testDMPEntreDataManager.GetStatus(Message) = True Then
                ReportStatus(True, "Connection Success!")
            Else
                ReportStatus(False, "Connection Failure! " & vbCrLf & Message)
            End If
        End If
    End Sub

    Private Function CheckInputFields() As Boolean
        ' Stops at the first empty field in host, port, user, password order. For example, a
        ' filled host with an empty port shows only the port prompt.
        CheckInputFields = False
        If txtHostAddress.Text = "" Then
            lblStatus.Text = "Please enter host name"
        ElseIf txtHostPort.Text = "" Then
            lblStatus.Text = "Please enter host post"
        ElseIf txtUserName.Text = "" Then
            lblStatus.Text = "Please enter username"
        ElseIf txtPassword.Text = "" Then
            lblStatus.Text = "Please enter password"
        Else
            CheckInputFields = True
        End If
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.BuildOptionsHashTable()
        ' Setting DialogResult closes the modal dialog.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        Me.m_bLoadingForm = True
        ' An empty table makes Load use every default, including an empty host address, and the
        ' test manager is reconfigured with those values.
        Me.m_htOptions = New Hashtable
        Me.frmDMPEntreDataManager_Load(sender, e)
        Me.m_bLoadingForm = False
    End Sub

    Public Function ShowDMPDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        Me.m_htOptions = htOptions
        Me.m_dbConn = db
        ' Blocks until the dialog closes, and Load runs when the dialog is shown.
        ShowDMPDataSetup = Me.ShowDialog()
        ' Returned whatever the dialog result. Because Load rebuilds the table, a cancelled dialog
        ' still returns a new table built from the controls at the last rebuild, not the original
        ' object.
        htOptions = Me.m_htOptions
    End Function
End Class
