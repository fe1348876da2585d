' Does the host program's part, which is not available here: it loads the plug-in with its settings
' and a local store, then runs one of its jobs.
'   mono Example.exe setup|status|sync SETTINGS_FILE STORE_FILE
' SETTINGS_FILE holds key=value lines under the dmp_entre_ keys; STORE_FILE holds the local tables.
Imports DMPEntreDataManagerPlugin
Imports Telaeris.Utilities

Module Example

    Sub Main(args As String())
        Dim htSettings As New Hashtable
        If File.Exists(args(1)) Then
            For Each sLine As String In File.ReadAllLines(args(1))
                Dim iEquals As Integer = sLine.IndexOf("="c)
                If iEquals > 0 Then
                    htSettings(sLine.Substring(0, iEquals).Trim()) = sLine.Substring(iEquals + 1).Trim()
                End If
            Next
        End If

        Dim dataManager As New DMPEntreDataManager
        Console.WriteLine("Data manager: " & dataManager.GetDataManagerType().ToString())
        dataManager.SetSettings(htSettings, New cDb(args(2)))

        Select Case args(0)
            Case "setup"
                If dataManager.ShowSettingsForm() = DialogResult.OK Then
                    File.WriteAllLines(args(1), dataManager.m_htSettings.Keys.Cast(Of String).Select(Function(sKey) sKey & "=" & dataManager.m_htSettings(sKey).ToString()))
                    Console.WriteLine("Settings saved to " & args(1))
                End If
            Case "status"
                Dim sErr As String = ""
                If dataManager.GetStatus(sErr) Then
                    Console.WriteLine("Status: connected")
                Else
                    Console.WriteLine("Status: " & sErr)
                End If
            Case "sync"
                If dataManager.UpdateTables(Nothing) Then
                    Console.WriteLine("Sync succeeded; local tables in " & args(2))
                Else
                    Console.WriteLine("Sync failed")
                End If
        End Select
    End Sub

End Module
