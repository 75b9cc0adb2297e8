' Two data holders for a device setting and its list entries, each filled from the current record
' of an IDataReader through DataHelper using the named columns. ListItems always starts as an
' empty list and is not filled from the reader.
Namespace Data

  Public Class DeviceSetting
    Public Sub New()
      Me.ListItems = New List(Of DeviceSettingListItem)
    End Sub

    Public Sub New(ByVal objReader As IDataReader)
      Me.ListItems = New List(Of DeviceSettingListItem)
      ID = DataHelper.GetGUID(objReader, "ID")
      DeviceKey = DataHelper.GetString(objReader, "DeviceKey")
      ' The integer, defaulting to 0, is turned back into text and passed to Enum.Parse, which
      ' returns the JobTypes value with that number. For example, 2 gives the member whose value
      ' is 2.
      JobType = [Enum].Parse(GetType(MfpCapabilities.JobSettingsBase.JobTypes), DataHelper.GetInteger(objReader, "JobType", 0).ToString)
      Name = DataHelper.GetString(objReader, "Name")
      Value = DataHelper.GetString(objReader, "Value")
    End Sub

    Public Property ID As Guid
    Public Property DeviceKey As String
    Public Property JobType As Data.MfpCapabilities.JobSettingsBase.JobTypes
    Public Property Name As String
    Public Property Value As String
    Public Property ListItems As List(Of DeviceSettingListItem)
  End Class

  Public Class DeviceSettingListItem
    Public Sub New()

    End Sub

    Public Sub New(ByVal objReader As IDataReader)
      SettingID = DataHelper.GetGUID(objReader, "SettingID")
      Value = DataHelper.GetString(objReader, "Value")
    End Sub

    Public Property SettingID As Guid
    Public Property Value As String
  End Class

End Namespace
