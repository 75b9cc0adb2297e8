' Holds one row of an app's update history and builds it from a data reader. The sort, method and
' status enums are the types that the integer columns are parsed into.
Imports System.Data.Common
Imports System.Data.Sql
Imports System.Data.SqlClient

Namespace Data
    Public Class AppUpdateHistory
        Public Enum AppUpdateHistorySortOrder
            InstalledDate
            Name
            Status
            UpdateMethod
        End Enum
        Public Enum AppUpdateHistoryMethods
            Automatic = 0
            UserInitiated
            ManualFileUpload
        End Enum
        ''' <summary>
        ''' Status is stored as an integer. The explicit 0 for Successful and the order of the other
        ''' members fix which stored number means which state.
        ''' </summary>
        Public Enum AppUpdateHistoryStatus
            Successful = 0
            InProgress
            Failed
            Cancelled

        End Enum

        Public Property ID As Guid
        Public Property AppID As Guid
        Public Property Name As String
        Public Property Status As AppUpdateHistoryStatus
        Public Property InstalledDate As Date
        Public Property UpdateMethod As AppUpdateHistoryMethods
        Public Property FileName As String

        Public Sub New()

        End Sub
        Public Sub New(objReader As IDataReader)
            Me.ID = DataHelper.GetGUID(objReader, "ID")
            Me.AppID = DataHelper.GetGUID(objReader, "AppID")
            Me.Name = DataHelper.GetString(objReader, "Name")
            ' Enum.Parse reads the integer's text, so a stored 2 gives Failed. A number that has
            ' no member still parses, and keeps that raw value.
            Me.Status = [Enum].Parse(GetType(AppUpdateHistoryStatus), DataHelper.GetInteger(objReader, "Status", 0).ToString)
            ' InstalledDate is filled from the DateAdded column.
            Me.InstalledDate = DataHelper.GetDateTime(objReader, "DateAdded")
            Me.UpdateMethod = [Enum].Parse(GetType(AppUpdateHistoryMethods), DataHelper.GetInteger(objReader, "UpdateMethod", 0).ToString)
            Me.FileName = DataHelper.GetString(objReader, "FileName")
        End Sub
    End Class

End Namespace
