' Describes a maintenance task linked to a product registration. The reader constructor copies
' only ID, Name and ProductRegistrationID, so Description stays Nothing.
Imports System.Data.SqlServerCe
Imports RenlaNia.MICASAgent.Lib.Data

Namespace Models
Public Class DeviceAlertMaintenanceTask

    Public Property ID As Guid
    Public Property ProductRegistrationID As Guid
    Public Property Name As String
    Public Property Description As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal objReader As IDataReader)
        Me.ID = DataHelper.GetGUID(objReader, "ID")
        Me.Name = DataHelper.GetString(objReader, "Name")
        Me.ProductRegistrationID = DataHelper.GetGUID(objReader, "ProductRegistrationID")
    End Sub

End Class
End Namespace
