Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Data.MfpCapabilities

Imports System.Data.SqlServerCe


Namespace Data

  Partial Public Class SqlCeProvider
    Implements IDisposable

#Region "Private Declarations"

    ''' <summary>
    ''' The SqlCeProvider methods here store device settings, their list items and per-device
    ''' SkywellSettings through Connection. Each Save method looks the row up first and then issues
    ''' an INSERT or an UPDATE. A DeviceSetting is matched by device key, name and job type; a list
    ''' item by setting ID and value; Skywell settings by device key. GetJobSettingListItems fills
    ''' every Setting-typed property of a job settings object from the items stored under that
    ''' property's name. Dispose closes the connection if it is open.
    ''' </summary>
    Public Delegate Sub DiscoveryQueueItemDelegate(ByVal QueueItems As List(Of DiscoveryQueueItem))

    'Methods
    ''' <summary>
    ''' Save a DeviceSetting
    ''' </summary>
    ''' <param name="DeviceSetting">The DeviceSetting to save.</param>
    ''' <returns>The ID of the saved DeviceSetting.</returns>
    Private Function SaveDeviceSetting(ByVal DeviceSetting As DeviceSetting) As Guid

      Dim objExisting As DeviceSetting = Nothing

      ' The lookup is by device key, name and job type, not by ID. Saving a setting that has a new
      ' ID but the same three values therefore updates the old row and returns the old ID.
      objExisting = GetDeviceSettingByName(DeviceSetting.DeviceKey, DeviceSetting.Name, DeviceSetting.JobType)

      If objExisting Is Nothing Then
        Dim strSql As String = _
        "INSERT INTO DeviceSetting  " & _
        " (ID, DeviceKey, JobType, Name, Value) VALUES  " & _
        " (@ID, @DeviceKey, @JobType, @Name, @Value) "
        SqlCeHelper.ExecuteNonQuery(Connection, strSql, New SqlCeParameter("@ID", DeviceSetting.ID), New SqlCeParameter("@DeviceKey", DeviceSetting.DeviceKey), New SqlCeParameter("@JobType", DeviceSetting.JobType), New SqlCeParameter("@Name", DeviceSetting.Name), New SqlCeParameter("@Value", DeviceSetting.Value))

        ' After an insert, the passed setting's own ID is returned. Its list items are saved with
        ' whatever SettingID they already carry.
        objExisting = DeviceSetting
        For Each item As DeviceSettingListItem In DeviceSetting.ListItems
          SaveDeviceSettingListItem(item)
        Next
      Else
        Dim strSql As String = _
        "UPDATE DeviceSetting SET " & _
        "DeviceKey = @DeviceKey, " & _
      "JobType = @JobType, " & _
      "Name = @Name, " & _
      "Value = @Value " & _
        "WHERE ID = @ID"


        ' The UPDATE targets the existing row's ID, so that row keeps its ID even when the passed
        ' setting carries a different one.
        SqlCeHelper.ExecuteNonQuery(Connection, strSql, New SqlCeParameter("@ID", objExisting.ID), New SqlCeParameter("@DeviceKey", DeviceSetting.DeviceKey), New SqlCeParameter("@JobType", DeviceSetting.JobType), New SqlCeParameter("@Name", DeviceSetting.Name), New SqlCeParameter("@Value", DeviceSetting.Value))


        For Each item As DeviceSettingListItem In DeviceSetting.ListItems
          ' Each item is pointed at the existing row before it is saved, which also changes the
          ' caller's list items.
          item.SettingID = objExisting.ID
          SaveDeviceSettingListItem(item)
        Next

      End If

      Return objExisting.ID
    End Function

    Private Function GetJobSettingListItems(ByVal DeviceKey As String, ByVal JobSettings As JobSettingsBase) As JobSettingsBase

      Dim objType As Type = JobSettings.GetType
      Dim properties() As System.Reflection.PropertyInfo = objType.GetProperties()

      Dim jobSetting As Setting
      Dim jobType As JobSettingsBase.JobTypes = JobSettings.JobType

      ' Reflection visits every public property, and only properties typed exactly as Setting are
      ' filled; a property declared as a subclass of Setting is passed over.
      For Each pi As System.Reflection.PropertyInfo In properties
        If pi.PropertyType Is GetType(Setting) = True Then
          jobSetting = CType(pi.GetValue(JobSettings, Nothing), Setting)
          If jobSetting IsNot Nothing Then
            ' Items are read with the property's name as the setting name, so a property named P
            ' reads the rows whose DeviceSetting.Name is "P". A property holding Nothing is left
            ' alone, and the object passed in is changed in place and returned.
            jobSetting.ListItems = ListDeviceSettingListItemsBySetting(DeviceKey, jobType, pi.Name, jobSetting)
          End If

        End If
      Next

      Return JobSettings

    End Function

    ''' <summary>
    ''' Retrieve a collection(list) of SettingListItem by JobSetting Name
    ''' </summary>
    Public Function ListDeviceSettingListItemsBySetting(ByVal DeviceKey As String, ByVal JobType As JobSettingsBase.JobTypes, ByVal Name As String, ByVal JobSetting As Setting) As List(Of SettingListItem)
      Dim list As New List(Of SettingListItem)

      Dim objReader As IDataReader = Nothing

      Dim strSql As String = _
      "SELECT DeviceSettingListItem.* FROM DeviceSettingListItem " & _
      "INNER JOIN DeviceSetting ON  " & _
      " DeviceSettingListItem.SettingID = DeviceSetting.ID WHERE  " & _
      " DeviceSetting.DeviceKey = @DeviceKey  " & _
      " AND DeviceSetting.JobType = @JobType  " & _
      " AND DeviceSetting.Name = @Name "


      objReader = SqlCeHelper.ExecuteReader(Connection, strSql, New SqlCeParameter("@DeviceKey", DeviceKey), New SqlCeParameter("@JobType", JobType), New SqlCeParameter("@Name", Name))

      Dim objListItem As DeviceSettingListItem
      Dim objSettingListItem As SettingListItem
      Do While objReader.Read()
        objListItem = New DeviceSettingListItem(objReader)

        ' Only each row's Value is carried into the SettingListItem; its SettingID is not kept.
        objSettingListItem = New SettingListItem(objListItem.Value)
        list.Add(objSettingListItem)

      Loop
      objReader.Close()

      Return list

    End Function

    ''' <summary>
    ''' Retrieve a specific DeviceSettingListItem
    ''' </summary>
    Public Function GetDeviceSettingListItem(ByVal SettingListItem As DeviceSettingListItem) As DeviceSettingListItem
      Dim objReturnValue As DeviceSettingListItem = Nothing

      Dim objReader As IDataReader = Nothing

      Dim strSql As String = _
       "SELECT * FROM DeviceSettingListItem " & _
       "WHERE SettingID = @SettingID  " & _
       "AND Value = @Value "

      ' Setting ID and value together act as the item's key. SaveDeviceSettingListItem therefore
      ' never inserts the same value twice under one setting.
      objReader = SqlCeHelper.ExecuteReader(Connection, strSql, New SqlCeParameter("@SettingID", SettingListItem.SettingID), New SqlCeParameter("@Value", SettingListItem.Value))

      If objReader.Read() Then
        objReturnValue = New DeviceSettingListItem(objReader)
      End If
      objReader.Close()

      Return objReturnValue
    End Function

    ''' <summary>
    ''' Save a DeviceSettingListItem
    ''' </summary>
    ''' <param name="SettingListItem">The DeviceSettingListItem to save.</param>
    ''' <returns>The SettingID of the saved DeviceSettingListItem.</returns>
    Public Function SaveDeviceSettingListItem(ByVal SettingListItem As DeviceSettingListItem) As Guid

      Dim objExisting As DeviceSettingListItem = Nothing


      objExisting = GetDeviceSettingListItem(SettingListItem)

      If objExisting Is Nothing Then
        Dim strSql As String = _
        "INSERT INTO DeviceSettingListItem  " & _
        " (SettingID, Value) VALUES  " & _
        " (@SettingID, @Value) "
        SqlCeHelper.ExecuteNonQuery(Connection, strSql, New SqlCeParameter("@SettingID", SettingListItem.SettingID), New SqlCeParameter("@Value", SettingListItem.Value))

      Else
        Dim strSql As String = _
        "UPDATE DeviceSettingListItem SET " & _
        "Value = @Value " & _
          "WHERE SettingID = @SettingID AND Value = @Value"
        SqlCeHelper.ExecuteNonQuery(Connection, strSql, New SqlCeParameter("@SettingID", SettingListItem.SettingID), New SqlCeParameter("@Value", SettingListItem.Value))
      End If

      ' The item's SettingID is returned whether the item was inserted or already present.
      Return SettingListItem.SettingID
    End Function

    Public Function ListDeviceAuthorizationSetting() As List(Of SkywellSettings)
      Dim list As New List(Of SkywellSettings)
      Dim objReader As IDataReader = Nothing

      Dim strSql As String = _
      "SELECT * FROM SkywellSettings "

      ' Every SkywellSettings row is returned, and without ORDER BY the order is not fixed.
      objReader = SqlCeHelper.ExecuteReader(Connection, strSql)

      Dim obj As SkywellSettings
      Do While objReader.Read()
        obj = New SkywellSettings(objReader)
        list.Add(obj)
      Loop
      objReader.Close()

      Return list
    End Function

    Public Function GetSkywellSettings(ByVal DeviceKey As String) As SkywellSettings
      Dim objReturnValue As SkywellSettings = Nothing
      Dim objReader As IDataReader = Nothing

      Dim strSql As String = _
       "SELECT * FROM SkywellSettings " & _
       "WHERE DeviceKey = @DeviceKey "

      ' Only the first row for the key is read.
      objReader = SqlCeHelper.ExecuteReader(Connection, strSql, New SqlCeParameter("@DeviceKey", DeviceKey))

      If objReader.Read() Then
        objReturnValue = New SkywellSettings(objReader)
      End If
      objReader.Close()


      Return objReturnValue
    End Function

    Public Function SaveSkywellSettings(ByVal SkywellSettings As SkywellSettings) As String
      Dim objExisting As SkywellSettings = Nothing

      Dim objMfpDevice As MfpDevice = GetMfpDevice(SkywellSettings.DeviceKey)

      objExisting = GetSkywellSettings(SkywellSettings.DeviceKey)
      If objExisting Is Nothing Then
        Dim strsql As String = _
          "INSERT INTO SkywellSettings  " & _
          " ( DeviceKey, FtpUserName, FtpPassword, FtpPort, FtpUsePassive, DateAdded) VALUES  " & _
          " ( @DeviceKey, @FtpUserName, @FtpPassword, @FtpPort, @FtpUsePassive, @DateAdded ) "

        ' DateAdded is stamped only on insert; the update below stamps DateLastUpdated and leaves
        ' DateAdded as it was.
        SqlCeHelper.ExecuteNonQuery(Connection, strsql, New SqlCeParameter("@DeviceKey", SkywellSettings.DeviceKey), New SqlCeParameter("@FtpUserName", SkywellSettings.FtpUserName),
        New SqlCeParameter("@FtpPassword", SkywellSettings.EncryptedFtpPassword),
        New SqlCeParameter("@FtpPort", SkywellSettings.FtpPort),
        New SqlCeParameter("@FtpUsePassive", SkywellSettings.FtpUsePassive),
        New SqlCeParameter("@DateAdded", Now()))

      Else


        Dim strsql As String = _
      "UPDATE SkywellSettings SET " & _
      "FtpUserName = @FtpUserName, " & _
      "FtpPassword = @FtpPassword, " & _
      "FtpPort = @FtpPort, " & _
      "FtpUsePassive = @FtpUsePassive, " & _
      "DateLastUpdated = @DateLastUpdated " & _
      "WHERE DeviceKey = @DeviceKey"

        ' Rows are matched by device key, which therefore acts as the row's key.
        SqlCeHelper.ExecuteNonQuery(Connection, strsql, New SqlCeParameter("@DeviceKey", SkywellSettings.DeviceKey), New SqlCeParameter("@FtpUserName", SkywellSettings.FtpUserName),
        New SqlCeParameter("@FtpPassword", SkywellSettings.EncryptedFtpPassword),
        New SqlCeParameter("@FtpPort", SkywellSettings.FtpPort),
        New SqlCeParameter("@FtpUsePassive", SkywellSettings.FtpUsePassive),
          New SqlCeParameter("@DateLastUpdated", Now))


      End If


      Return SkywellSettings.DeviceKey

    End Function

    Public Sub UpdateSkywellFullLogProcessedDate(ByVal SkywellSettings As SkywellSettings)
      Dim strSql As String = _
      "UPDATE SkywellSettings SET " & _
      "FullLogLastProcessingDate = @FullLogLastProcessingDate, " & _
      "DateLastUpdated = @DateLastUpdated " & _
        "WHERE DeviceKey = @DeviceKey "

      ' Only the processing date and the update stamp are written; the other values in the object
      ' are not saved.
      SqlCeHelper.ExecuteNonQuery(Connection, strSql,
                                  New SqlCeParameter("@DeviceKey", SkywellSettings.DeviceKey),
                                  New SqlCeParameter("@FullLogLastProcessingDate", SkywellSettings.FullLogLastProcessingDate),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
      ' The connection is closed whether disposing is True or False, but only while it is open.
      ' After the first call, disposedValue makes repeat calls do nothing.
      If Not Me.disposedValue Then
        If disposing Then
        End If

        If mobjConnection IsNot Nothing AndAlso mobjConnection.State = ConnectionState.Open Then
          mobjConnection.Close()
        End If
      End If
      Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

#End Region

  End Class

End Namespace
