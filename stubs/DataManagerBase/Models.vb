' Stands in for the host program's record classes, with the fields the plug-in sets; cDb stores
' each record's public fields as JSON.
Imports Newtonsoft.Json

Namespace Telaeris.Models

    Public Class BaseData
        Public external_id As String
        ' Records whose fields take this record's local id once it is stored.
        <JsonIgnore>
        Public lstDependencies As New List(Of BaseDataDependency)
    End Class

    Public Class BaseDataDependency
        Public field As String
        Public record As BaseData
        Public value As Object

        Public Sub New(sField As String, dependentRecord As BaseData, oValue As Object)
            field = sField
            record = dependentRecord
            value = oValue
        End Sub
    End Class

    Public Class GroupData
        Inherits BaseData
        Public name As String
    End Class

    Public Class BadgeTypeData
        Inherits BaseData
        Public name As String
    End Class

    Public Class UserData
        Inherits BaseData
        Public external_data As String
        Public first_name As String
        Public last_name As String
        Public employee_no As String
        Public address_line_1 As String
        Public address_line_2 As String
        Public address_city As String
        Public state As String
        Public address_zip As String
        Public telephone As String
        Public email As String
    End Class

    Public Class PictureData
        Inherits BaseData
        Public user_id As Integer
        Public picture As Byte()
    End Class

    Public Class BadgeData
        Inherits BaseData
        Public badge_no As String
        Public user_id As Integer
        Public badge_type_id As Integer
        Public activation_date As Date
        Public expiration_date As Date
        Public invalid As String
    End Class

    Public Class GroupUserData
        Inherits BaseData
        Public user_id As Integer
        Public group_id As Integer
    End Class

End Namespace
