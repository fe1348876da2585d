' Stands in for the host program's data-manager base class, which is not available here: it keeps
' the settings and the database object the host hands in, logs to the console and pushes the
' plug-in's records into the host's local tables (cDb).
Imports System.Data.Common
Imports System.Windows.Forms
Imports Telaeris.Utilities
Imports Telaeris.Models

Namespace DataManagerBase

    Public Module modDataManagerEnums
        Public Enum DATAMANAGER_TYPE
            DMP_ENTRE
        End Enum
    End Module

    Public MustInherit Class cBaseDataManager

        Public m_htSettings As Hashtable
        Protected g_dbConn As cDb

        Public Overridable Sub SetSettings(ht As Hashtable, dbConn As cDb)
            m_htSettings = ht
            g_dbConn = dbConn
        End Sub

        Public MustOverride Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Public MustOverride Function ShowSettingsForm() As DialogResult
        Public MustOverride Function GetStatus(ByRef sErr As String) As Boolean
        Public MustOverride Function UpdateTables(sender As Object) As Boolean

        Protected Sub RaiseLoggedEvent(sMessage As String, logType As Logging.LOG_TYPE)
            Console.WriteLine(logType.ToString() & ": " & sMessage)
        End Sub

        ' The host's flag, connection and transaction arguments are taken as the host takes them;
        ' the file store behind cDb needs none of them.
        Protected Function GetTableMappingsIntoHashTable(sTable As String, sKeyField As String, bHostFlag As Boolean, conn As DbConnection, trans As DbTransaction) As Hashtable
            Return g_dbConn.GetTableMappings(sTable, sKeyField)
        End Function

        Protected Function GetDeletedRecords(sTable As String, lstRecords As List(Of BaseData), bHostFlag As Boolean, conn As DbConnection) As List(Of BaseData)
            Return g_dbConn.GetDeletedRecords(sTable, lstRecords)
        End Function

        Protected Sub RaiseBadgeTypesUpdated(lstRecords As List(Of BaseData))
            g_dbConn.SaveRecords("badge_types", lstRecords)
        End Sub

        Protected Sub RaiseBadgeTypesRemoved(lstRecords As List(Of BaseData))
            g_dbConn.RemoveRecords("badge_types", lstRecords)
        End Sub

        Protected Sub RaiseUsersUpdated(lstRecords As List(Of BaseData), bHostFlag As Boolean, conn As DbConnection)
            g_dbConn.SaveRecords("users", lstRecords)
        End Sub

        Protected Sub RaiseUsersRemoved(lstRecords As List(Of BaseData))
            g_dbConn.RemoveRecords("users", lstRecords)
        End Sub

        Protected Sub RaisePicturesUpdated(lstRecords As List(Of BaseData))
            g_dbConn.SaveRecords("pictures", lstRecords)
        End Sub

        Protected Sub RaisePicturesRemoved(lstRecords As List(Of BaseData))
            g_dbConn.RemoveRecords("pictures", lstRecords)
        End Sub

        Protected Sub RaiseBadgesUpdated(lstRecords As List(Of BaseData))
            g_dbConn.SaveRecords("badges", lstRecords)
        End Sub

        Protected Sub RaiseBadgesRemoved(lstRecords As List(Of BaseData))
            g_dbConn.RemoveRecords("badges", lstRecords)
        End Sub

        Protected Sub RaiseGroupsUpdated(lstRecords As List(Of BaseData))
            g_dbConn.SaveRecords("groups", lstRecords)
        End Sub

        Protected Sub RaiseGroupsRemoved(lstRecords As List(Of BaseData))
            g_dbConn.RemoveRecords("groups", lstRecords)
        End Sub

        Protected Sub RaiseGroupsUsersUpdated(lstRecords As List(Of BaseData))
            g_dbConn.SaveRecords("groups_users", lstRecords)
        End Sub

        Protected Sub RaiseGroupsUsersRemoved(lstRecords As List(Of BaseData))
            g_dbConn.RemoveRecords("groups_users", lstRecords)
        End Sub

    End Class

End Namespace
