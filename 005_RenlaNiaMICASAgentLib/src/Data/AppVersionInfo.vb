' Groups an app, its schema and its latest update history. The reader constructor fills the app
' and the schema from the same row.
Imports System.Data.Common
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.Data.Sql
Imports System.Data.SqlClient

Namespace Data
    Public Class AppVersionInfo
        Public Property App As Apps
        Public Property AppSchema As AppSchema
        Public Property LatestAppUpdateHistory As AppUpdateHistory

        Public Sub New()
            Me.App = New Apps()
            Me.AppSchema = New AppSchema()
            Me.LatestAppUpdateHistory = New AppUpdateHistory()
        End Sub

        Public Sub New(ByVal objReader As IDataReader)
            Me.App = New Apps()
            Me.AppSchema = New AppSchema()
            Me.LatestAppUpdateHistory = New AppUpdateHistory()

            ' LatestAppUpdateHistory is not read from the row and stays the empty instance made
            ' above, so callers must set it themselves.
            Me.App = New Apps(objReader)
            Me.AppSchema = New AppSchema(objReader)
        End Sub
    End Class
End Namespace
