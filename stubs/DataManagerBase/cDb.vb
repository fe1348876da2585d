' Stands in for the host program's database object and utilities. cDb keeps the local tables
' (badge_types, users, pictures, badges, groups, groups_users) in a JSON file, each record under
' its external_id with a local integer id, so that a later run sees what an earlier sync stored.
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Telaeris.Models

Namespace Telaeris.Utilities

    Public Class Logging
        Public Enum LOG_TYPE
            EXCEPTION
            NOTIFY
            WRITE
            SYSTEM
        End Enum
    End Class

    Public Module modUtilities
        Public Function NullToDate(value As Object) As Date
            If value Is Nothing OrElse IsDBNull(value) OrElse CStr(value) = "" Then
                Return Nothing
            End If
            Return CDate(value)
        End Function
    End Module

    Public Class cDb
        Private ReadOnly _sPath As String
        Private ReadOnly _jTables As JObject

        Public Sub New(sPath As String)
            _sPath = sPath
            _jTables = If(File.Exists(sPath), JObject.Parse(File.ReadAllText(sPath)), New JObject)
        End Sub

        Public Function CreateDbConnection(ByRef sConnectionString As String) As DbConnection
            Return New cDbConnection
        End Function

        Private Function GetTable(sTable As String) As JObject
            If _jTables(sTable) Is Nothing Then
                _jTables(sTable) = New JObject
            End If
            Return _jTables(sTable)
        End Function

        ''' <summary>
        ''' Inserts or updates each record by external_id; a new one gets the table's next local id,
        ''' which is then set in the named field of each record that depends on it.
        ''' </summary>
        Public Sub SaveRecords(sTable As String, lstRecords As List(Of BaseData))
            Dim jTable As JObject = GetTable(sTable)
            Dim iNextId As Integer = jTable.Properties().Select(Function(p) CInt(p.Value("id"))).DefaultIfEmpty(0).Max() + 1
            For Each record As BaseData In lstRecords
                Dim jStored As JToken = jTable(record.external_id)
                Dim iId As Integer
                If jStored Is Nothing Then
                    iId = iNextId
                    iNextId += 1
                Else
                    iId = jStored("id")
                End If
                Dim jRecord As JObject = JObject.FromObject(record)
                jRecord("id") = iId
                jTable(record.external_id) = jRecord
                For Each dependency As BaseDataDependency In record.lstDependencies
                    dependency.record.GetType().GetField(dependency.field).SetValue(dependency.record, iId)
                Next
            Next
            Save()
        End Sub

        Public Sub RemoveRecords(sTable As String, lstRecords As List(Of BaseData))
            Dim jTable As JObject = GetTable(sTable)
            For Each record As BaseData In lstRecords
                jTable.Remove(record.external_id)
            Next
            Save()
        End Sub

        ''' <summary>Returns the value of sKeyField mapped to the local id of each stored record.</summary>
        Public Function GetTableMappings(sTable As String, sKeyField As String) As Hashtable
            Dim htMappings As New Hashtable
            For Each jRecord As JProperty In GetTable(sTable).Properties()
                htMappings(CStr(jRecord.Value(sKeyField))) = CInt(jRecord.Value("id"))
            Next
            Return htMappings
        End Function

        ''' <summary>The stored records whose external_id is not among lstRecords.</summary>
        Public Function GetDeletedRecords(sTable As String, lstRecords As List(Of BaseData)) As List(Of BaseData)
            Dim hsKept As New HashSet(Of String)(lstRecords.Select(Function(r) r.external_id))
            Return GetTable(sTable).Properties().Where(Function(p) Not hsKept.Contains(p.Name)).
                Select(Function(p) New BaseData With {.external_id = p.Name}).ToList()
        End Function

        Private Sub Save()
            File.WriteAllText(_sPath, _jTables.ToString())
        End Sub
    End Class

    ''' <summary>The connection CreateDbConnection hands out: it only opens and closes.</summary>
    Friend Class cDbConnection
        Inherits DbConnection

        Private _state As ConnectionState = ConnectionState.Closed

        Public Overrides Property ConnectionString As String = ""
        Public Overrides ReadOnly Property Database As String = ""
        Public Overrides ReadOnly Property DataSource As String = ""
        Public Overrides ReadOnly Property ServerVersion As String = ""

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return _state
            End Get
        End Property

        Public Overrides Sub Open()
            _state = ConnectionState.Open
        End Sub

        Public Overrides Sub Close()
            _state = ConnectionState.Closed
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Throw New NotSupportedException()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
