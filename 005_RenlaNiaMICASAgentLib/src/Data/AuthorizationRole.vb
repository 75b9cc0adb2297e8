' Models a role and its permissions on each resource, built from a data reader row or from values
' in code. The role's Permissions dictionary is keyed by a string and kept sorted. The reader
' constructor leaves it empty, so it has to be filled separately with AuthorizationRolePermission
' objects.
Imports System.Data.Common
Imports System.Data.Sql
Imports System.Data.SqlClient

Namespace Data
    Public Class AuthorizationRole
        ''' <summary>
        ''' Stays -1 when the role is built with the empty constructor.
        ''' </summary>
        Public Property ID As Integer = -1
        Public Property Name As String
        Public Property IsBuiltIn As Boolean = False
        Public Property IsFixed As Boolean = False
        Public Property AddedByUser As String
        Public Property DateAdded As Date
        Public Property ChangedByUser As String
        Public Property DateLastChanged As Date
        Public Property Permissions As New SortedDictionary(Of String, AuthorizationRolePermission)

        Public Sub New()

        End Sub
        Public Sub New(objReader As IDataReader)
            Me.ID = DataHelper.GetInteger(objReader, "ID", 0)
            Me.Name = DataHelper.GetString(objReader, "Name")
            Me.IsBuiltIn = DataHelper.GetBoolean(objReader, "IsBuiltIn")
            Me.IsFixed = DataHelper.GetBoolean(objReader, "IsFixed")
            Me.AddedByUser = DataHelper.GetString(objReader, "AddedByUser")
            Me.DateAdded = DataHelper.GetDateTime(objReader, "DateAdded")
            Me.ChangedByUser = DataHelper.GetString(objReader, "ChangedByUser")
            Me.DateLastChanged = DataHelper.GetDateTime(objReader, "DateLastChanged")
        End Sub

    End Class

    ''' <summary>
    ''' Links a role ID to one resource identifier and the permission flags granted on that
    ''' resource.
    ''' </summary>
    Public Class AuthorizationRolePermission

        ''' <summary>
        ''' The Flags attribute lets permissions be combined with Or. For example, View Or
        ''' FullControl gives 65537, and HasFlag can test each bit.
        ''' </summary>
        <Flags>
        Public Enum PermissionTypes
            None = 0
            View = 1
            Reserved01 = 2
            Reserved02 = 4
            Reserved03 = 16
            Reserved04 = 32
            Reserved05 = 64
            Reserved06 = 128
            Reserved07 = 256
            Reserved08 = 512
            Reserved09 = 1024
            Reserved10 = 2048
            Reserved11 = 4096
            Reserved12 = 8192
            Reserved13 = 16384
            Reserved14 = 32768
            FullControl = 65536
        End Enum

        Public Property AuthorizationRoleID As Integer = -1
        Public Property ResourceIdentifier As String
        Public Property Permissions As PermissionTypes

        Public Sub New()
        End Sub
        Public Sub New(ByVal objReader As IDataReader)
            Me.AuthorizationRoleID = DataHelper.GetInteger(objReader, "AuthorizationRoleID", 0)
            Me.ResourceIdentifier = DataHelper.GetString(objReader, "ResourceIdentifier")
            ' The stored integer may hold several flags at once, so Enum.Parse of "65537" yields
            ' View together with FullControl.
            Me.Permissions = [Enum].Parse(GetType(AuthorizationRolePermission.PermissionTypes), DataHelper.GetInteger(objReader, "PermissionTypeIndex", 0).ToString)
        End Sub
        ''' <summary>
        ''' Builds a permission from given values without reading a row.
        ''' </summary>
        Public Sub New(AuthorizationRoleID As Integer, ResourceIdentifier As String, Permissions As PermissionTypes)
            Me.AuthorizationRoleID = AuthorizationRoleID
            Me.ResourceIdentifier = ResourceIdentifier
            Me.Permissions = Permissions
        End Sub
    End Class
End Namespace
