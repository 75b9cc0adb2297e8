' Pulls telemetry from a Skywell unit by listing the dated data-log files in its FTP datalog
' folder and downloading them one request at a time. Today's file, or failing that the newest file
' with a readable last record, supplies current readings and settings. Each earlier day after the
' stored full-log processing date is replayed row by row into per-day min/max/average history and
' rising-edge events. A shared per-device cache carries the last settings, readings and event
' states between calls, so unless a cache refresh is asked for only changed readings, changed
' settings and newly raised events are reported. Connection details and the full-log processing
' date are read from and written to the local SqlCeProvider store.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models
Imports Newtonsoft.Json
Imports SnmpSharpNet

Public Class SkywellUtilities
	''' <summary>
	''' Per-device state kept across calls and instances, keyed by Device.ID: the last settings, the
	''' last value of each reading type and the last on/off state of each event type.
	''' GetDeviceTelemetry writes a device's entry back only when it keeps the update it built.
	''' </summary>
	Private Shared mobjPreviousReadingsList As New SkywellPreviousResultsList


	''' <summary>
	''' Returns Nothing when the device has no Skywell settings, when the directory listing fails,
	''' or when nothing new was found and RefreshCache is False. Other exceptions are logged rather
	''' than thrown.
	''' </summary>
	Public Function GetDeviceTelemetry(ByVal Device As MfpDevice, ByVal RefreshCache As Boolean) As TelemetryUpdate
		Dim objPreviousFiles As New SortedList(Of DateTime, String)
		Dim dtmLastNotification As DateTime
		Dim objReader As StreamReader
		Dim objResponse As FtpWebResponse
		Dim strLine As String
		Dim objSkywellSettings As Data.SkywellSettings
		Dim readDate As Nullable(Of DateTime)
		Dim objTelemetryUpdate As TelemetryUpdate = Nothing
		Dim mfpHelperSetting As MfpHelperSettings
		Dim settingsChanged As Boolean = False
		Dim fileCount As Integer
		Dim readingHistoryList As New List(Of SkywellReadingHistory)
		Dim eventList As New List(Of SkywellEvent)
		Dim currentStatus As SkywellPreviousResults
		Dim intRecentFiles As Integer
		Dim objSqlProvider As New SqlCeProvider

		mfpHelperSetting = objSqlProvider.GetMfpHelperSettings()
		objSkywellSettings = objSqlProvider.GetSkywellSettings(Device.ID)
		objSqlProvider = Nothing

		Try
			' ListDirectory makes each line of the response a bare file name, which GetLogFile
			' later appends to the same folder URL; GetWebResponse gives Nothing when the device
			' has no Skywell settings.
			objResponse = Me.GetWebResponse(Device, Me.GetFtpAddress(Device), WebRequestMethods.Ftp.ListDirectory)
			If objResponse Is Nothing = False Then
				currentStatus = mobjPreviousReadingsList.GetDeviceData(Device.ID)
				If currentStatus Is Nothing Then
					currentStatus = New SkywellPreviousResults
				End If
				objTelemetryUpdate = New TelemetryUpdate(MfpDevice.DeviceTypes.Skywell)
				objTelemetryUpdate.Device.NetworkAddress = Device.NetworkAddress
				objTelemetryUpdate.Device.MACAddress = Device.MACAddress
				' The update is tagged with the registration id, while the cache and the settings
				' lookups use the local Device.ID.
				objTelemetryUpdate.Device.ID = Device.RenlaNiaRegistrationId

				objReader = New StreamReader(objResponse.GetResponseStream())
				dtmLastNotification = Now

				' The SortedList orders log files oldest first by the date in their names. Lines
				' that are not data-log names are dropped; a second name with the same date makes
				' Add throw, and the outer Catch logs that.
				Do Until objReader.EndOfStream
					strLine = objReader.ReadLine
					readDate = MatchSkywellDataLogFileRegEx(strLine)
					If readDate.HasValue = True Then
						objPreviousFiles.Add(readDate.Value, strLine)
					End If
				Loop
				objReader.Close()
				objResponse.Close()

				' On a device's first run a cut-off date is chosen so that only recent history is
				' replayed. With any file from the last seven days, the cut-off is midnight seven
				' days back. Otherwise, with more than ten files, it is the date of the tenth
				' newest, so the nine newer ones are replayed. Example: 15 old files put the
				' cut-off at index 5, and files 6 to 14 are processed as full logs.
				If objSkywellSettings.FullLogLastProcessingDate = Nothing Then
					For Each dtmFileDate As Date In objPreviousFiles.Keys
						If dtmFileDate > DateTime.Now.AddDays(-7) Then
							intRecentFiles += 1
						End If
					Next
					If intRecentFiles > 0 Then
						objSkywellSettings.FullLogLastProcessingDate = DateTime.Now.AddDays(-7).Date
					Else
						If objPreviousFiles.Count > 10 Then
							objSkywellSettings.FullLogLastProcessingDate = objPreviousFiles.Keys(objPreviousFiles.Count - 10)
						End If
					End If
				End If

				' Files are visited oldest first. Today's file only gives current data. A past
				' file is replayed in full only when its date is strictly after the cut-off, so
				' the cut-off day itself is skipped.
				For Each strFile As String In objPreviousFiles.Values
					readDate = Me.MatchSkywellDataLogFileRegEx(strFile)
					If readDate.HasValue = True Then
						If readDate = DateTime.Now.Date = True Then
							settingsChanged = Me.ProcessCurrentData(Me.GetLogFile(Device, strFile), objTelemetryUpdate, currentStatus.CurrentSettings, currentStatus.CurrentReadingList, RefreshCache)
						ElseIf readDate > objSkywellSettings.FullLogLastProcessingDate = True AndAlso readDate < DateTime.Now.Date = True Then
							' The event-state dictionary belongs to the cached status, so fault
							' states carry over from one day's file to the next and across calls.
							' A fault still on at midnight is therefore not reported again.
							ProcessFullLog(Me.GetLogFile(Device, strFile), objTelemetryUpdate, currentStatus.CurrentStatus, readingHistoryList, eventList)
							Dim objFullLogProvider As New SqlCeProvider
							' The processed date is saved after each file. A failure on a later
							' file then does not cause earlier days to be replayed next time, and
							' later files in this loop compare against the raised cut-off.
							objSkywellSettings.FullLogLastProcessingDate = readDate.Value
							objFullLogProvider.UpdateSkywellFullLogProcessedDate(objSkywellSettings)
							objFullLogProvider = Nothing
						End If
					End If
				Next
				' The flag holds ProcessCurrentData's result, which is True once a last record has
				' been fully parsed; it does not say whether settings changed. When today's file
				' was missing or gave no record, files are tried newest to oldest until one yields
				' a record or fileCount reaches 0.
				If settingsChanged = False Then
					If objPreviousFiles.Count > 0 Then
						fileCount = objPreviousFiles.Count
						Do
							' Each attempt replaces CurrentReadings, so the readings reported are
							' those from the last file tried.
							settingsChanged = Me.ProcessCurrentData(Me.GetLogFile(Device, objPreviousFiles.Values(fileCount - 1)), objTelemetryUpdate, currentStatus.CurrentSettings, currentStatus.CurrentReadingList, RefreshCache)
							fileCount -= 1
						Loop Until settingsChanged = True OrElse fileCount = Nothing
					End If
				End If

				' Lists gathered across all replayed days are attached here once, even when empty.
				objTelemetryUpdate.SkywellTelemetry.ReadingHistory = readingHistoryList
				objTelemetryUpdate.SkywellTelemetry.Events = eventList

				' The update is kept when a cache refresh was asked for or it carries data. Only
				' then is the device's last-notification time saved and its state written back to
				' the shared cache; otherwise Nothing is returned.
				If objTelemetryUpdate Is Nothing = False AndAlso (RefreshCache = True OrElse objTelemetryUpdate.HasData = True) Then
					Dim objNotificationProvider As New SqlCeProvider
					Device.LastNotification = Now
					objNotificationProvider.UpdateMfpDeviceLastNotification(Device)
					objNotificationProvider.Dispose()
					objNotificationProvider = Nothing
					mobjPreviousReadingsList.AddOrUpdate(Device.ID, currentStatus)
				Else
					objTelemetryUpdate = Nothing
				End If

			Else
				objTelemetryUpdate = Nothing
			End If

		Catch exNet As WebException
			' Timeouts and refused connections are not logged. The test matches lower-cased
			' English message text, so the same failures reported in other wording are logged.
			If exNet.Message.ToLower.IndexOf("the operation has timed out") < 0 AndAlso exNet.Message.ToLower.IndexOf("unable to connect to the remote server") < 0 Then
				LogException(exNet)
			End If
		Catch ex As Exception
			LogException(ex)
		End Try

		Return objTelemetryUpdate
	End Function

	''' <summary>
	''' Extracts the date from a data-log file name and returns a null DateTime? when none is found.
	''' The pattern is not anchored and its unescaped dots match any character, but ParseExact needs
	''' literal dots. A name such as SkywellDataLog.yyyy.MM.dd.txt parses, while other separators
	''' make ParseExact throw FormatException to the caller.
	''' </summary>
	Private Function MatchSkywellDataLogFileRegEx(ByVal InputString As String) As DateTime?
		Dim objMatch As System.Text.RegularExpressions.Match
		Dim strPattern As String = "SkywellDataLog.(\d{4}.\d{2}.\d{2}).txt"

		objMatch = System.Text.RegularExpressions.Regex.Match(InputString, strPattern)
		If objMatch Is Nothing = True Then
			Return Nothing
		Else
			' A successful match has two groups, the whole match and the date capture.
			If objMatch.Groups.Count = 2 Then
				Return DateTime.ParseExact(objMatch.Groups(1).Value, "yyyy.MM.dd", CultureInfo.InvariantCulture)
			Else
				Return Nothing
			End If
		End If
	End Function

	''' <summary>
	''' Builds and sends one FTP request using the device's stored user name, password and
	''' passive-mode setting. KeepAlive is off, so each listing or download closes its own
	''' connection. Returns Nothing when no Skywell settings exist; a failed request throws
	''' WebException from GetResponse. The caller must close the returned response.
	''' </summary>
	Private Function GetWebResponse(ByVal Device As MfpDevice, ByVal FtpAddress As String, ByVal FtpMethod As String) As FtpWebResponse
		Dim objRequest As FtpWebRequest
		Dim objSettings As Data.SkywellSettings
		Dim MfpSettings As MfpHelperSettings
		Dim objSqlProvider As New SqlCeProvider

		objRequest = DirectCast(WebRequest.Create(FtpAddress), FtpWebRequest)
		objRequest.Method = FtpMethod
		objRequest.KeepAlive = False

		objSettings = objSqlProvider.GetSkywellSettings(Device.ID)
		MfpSettings = objSqlProvider.GetMfpHelperSettings()
		objSqlProvider = Nothing

		If objSettings Is Nothing = True Then
			Return Nothing
		Else
			' The password is recovered from the stored settings with the dealership id and the
			' device salt.
			objRequest.Credentials = New NetworkCredential(objSettings.FtpUserName, objSettings.GetPassword(MfpSettings.DealershipID, Device.Salt))
			objRequest.UsePassive = objSettings.FtpUsePassive
			Return DirectCast(objRequest.GetResponse(), FtpWebResponse)
		End If
	End Function

	Private Function GetFtpAddress(ByVal Device As MfpDevice) As String
		Dim objSettings As Data.SkywellSettings
		Dim objSqlProvider As New SqlCeProvider

		objSettings = objSqlProvider.GetSkywellSettings(Device.ID)
		objSqlProvider = Nothing

		If Device.NetworkAddress.StartsWith("ftp://") = True Then
			Return Device.NetworkAddress & ":" & objSettings.FtpPort.ToString & "/datalog/"
		Else
			Return "ftp://" & Device.NetworkAddress & ":" & objSettings.FtpPort.ToString & "/datalog/"
		End If
	End Function

	''' <summary>
	''' Downloads one file whose name came from the directory listing.
	''' </summary>
	Private Function GetLogFile(ByVal Device As MfpDevice, ByVal strFile As String) As FtpWebResponse
		Return GetWebResponse(Device, GetFtpAddress(Device) & strFile, WebRequestMethods.Ftp.DownloadFile)
	End Function

	''' <summary>
	''' Reads only the last record of a log and turns it into current readings and a settings
	''' snapshot. Returns True once every settings field has been read; it returns False when the
	''' log has no last record or parsing throws. PreviousSettings is ByRef so the caller's cached
	''' settings are replaced by the new snapshot.
	''' </summary>
	Private Function ProcessCurrentData(ByVal Response As FtpWebResponse, ByVal SkywellUpdate As TelemetryUpdate, ByRef PreviousSettings As Models.SkywellSettings, ByVal PreviousReadingList As SkywellReadingsList, ByVal RefreshCache As Boolean) As Boolean
		Dim currentReadingList As New List(Of SkywellReading)
		Dim objSettings As Models.SkywellSettings = Nothing
		Dim settingsChanged As Boolean = False
		Dim currentReadingsFound As Boolean = False
		Dim objDataReader As New DelimitedDataReader(Response.GetResponseStream)

		Try
			If objDataReader.ReadLast = True Then
				' Each reading type is compared with the cache; only new or changed values, or all
				' of them on refresh, go into currentReadingList.
				For Each objVal As SkywellReading.SkywellReadingTypes In [Enum].GetValues(GetType(SkywellReading.SkywellReadingTypes))
					SetCurrentReading(objVal, objDataReader, PreviousReadingList, RefreshCache, currentReadingList)
				Next
				objSettings = New Models.SkywellSettings
				objSettings.AppVersion = DataHelper.GetString(objDataReader, "App Version")
				' Each field is read twice, once into the snapshot and once for the comparison. X
				' = Y = False parses as (X = Y) = False, so any field that differs from the cached
				' settings sets the flag.
				If PreviousSettings.AppVersion = DataHelper.GetString(objDataReader, "App Version") = False Then
					settingsChanged = True
				End If
				objSettings.BoosterPumpMax = DataHelper.GetInteger(objDataReader, "Booster Pump Max", 0)
				If PreviousSettings.BoosterPumpMax = DataHelper.GetInteger(objDataReader, "Booster Pump Max", 0) = False Then
					settingsChanged = True
				End If
				objSettings.BoosterPumpPrimeTime = DataHelper.GetInteger(objDataReader, "Booster Pump Prime Time", 0)
				If PreviousSettings.BoosterPumpPrimeTime = DataHelper.GetInteger(objDataReader, "Booster Pump Prime Time", 0) = False Then
					settingsChanged = True
				End If
				objSettings.ColdTankSetPoint = DataHelper.GetInteger(objDataReader, "Cold Tank Set Point Degrees C", 0)
				If PreviousSettings.ColdTankSetPoint = DataHelper.GetInteger(objDataReader, "Cold Tank Set Point Degrees C", 0) = False Then
					settingsChanged = True
				End If
				objSettings.FirmwareVersion = DataHelper.GetString(objDataReader, "Firmware Version")
				If PreviousSettings.FirmwareVersion = DataHelper.GetString(objDataReader, "Firmware Version") = False Then
					settingsChanged = True
				End If
				objSettings.HotTankSetPoint = DataHelper.GetInteger(objDataReader, "Hot Tank Set Point Degrees C", 0)
				If PreviousSettings.HotTankSetPoint = DataHelper.GetInteger(objDataReader, "Hot Tank Set Point Degrees C", 0) = False Then
					settingsChanged = True
				End If
				objSettings.IsCollectionToStorageTankOn = DataHelper.GetBoolean(objDataReader, "Is Collection To Storage Tank On")
				If PreviousSettings.IsCollectionToStorageTankOn = DataHelper.GetBoolean(objDataReader, "Is Collection To Storage Tank On") = False Then
					settingsChanged = True
				End If
				objSettings.IsCoolerCompressorOn = DataHelper.GetBoolean(objDataReader, "Is Cooler Compressor On")
				If PreviousSettings.IsCoolerCompressorOn = DataHelper.GetBoolean(objDataReader, "Is Cooler Compressor On") = False Then
					settingsChanged = True
				End If
				objSettings.IsDefrostOn = DataHelper.GetBoolean(objDataReader, "Is Defrost On")
				If PreviousSettings.IsDefrostOn = DataHelper.GetBoolean(objDataReader, "Is Defrost On") = False Then
					settingsChanged = True
				End If
				objSettings.IsDehumidifierOn = DataHelper.GetBoolean(objDataReader, "Is Dehumidifier On")
				If PreviousSettings.IsDehumidifierOn = DataHelper.GetBoolean(objDataReader, "Is Dehumidifier On") = False Then
					settingsChanged = True
				End If
				objSettings.IsHotTankOn = DataHelper.GetBoolean(objDataReader, "Is Hot Tank On")
				If PreviousSettings.IsHotTankOn = DataHelper.GetBoolean(objDataReader, "Is Hot Tank On") = False Then
					settingsChanged = True
				End If
				objSettings.IsNegativeIonOn = DataHelper.GetBoolean(objDataReader, "Is Neg Ion On")
				If PreviousSettings.IsNegativeIonOn = DataHelper.GetBoolean(objDataReader, "Is Neg Ion On") = False Then
					settingsChanged = True
				End If
				objSettings.IsOzoneOn = DataHelper.GetBoolean(objDataReader, "Is Ozone On")
				If PreviousSettings.IsOzoneOn = DataHelper.GetBoolean(objDataReader, "Is Ozone On") = False Then
					settingsChanged = True
				End If
				objSettings.IsRecirculationOn = DataHelper.GetBoolean(objDataReader, "Is Recirculation On")
				If PreviousSettings.IsRecirculationOn = DataHelper.GetBoolean(objDataReader, "Is Recirculation On") = False Then
					settingsChanged = True
				End If
				objSettings.IsRefreshModeOn = DataHelper.GetBoolean(objDataReader, "Is Refresh Mode On")
				If PreviousSettings.IsRefreshModeOn = DataHelper.GetBoolean(objDataReader, "Is Refresh Mode On") = False Then
					settingsChanged = True
				End If
				objSettings.IsServiceModeOn = DataHelper.GetBoolean(objDataReader, "Is Service Mode On")
				If PreviousSettings.IsServiceModeOn = DataHelper.GetBoolean(objDataReader, "Is Service Mode On") = False Then
					settingsChanged = True
				End If
				objSettings.IsUVColdTankOn = DataHelper.GetBoolean(objDataReader, "Is UV Cold Tank On")
				If PreviousSettings.IsUVColdTankOn = DataHelper.GetBoolean(objDataReader, "Is UV Cold Tank On") = False Then
					settingsChanged = True
				End If
				objSettings.IsUVCollectionTankOn = DataHelper.GetBoolean(objDataReader, "Is UV Collection Tank On")
				If PreviousSettings.IsUVCollectionTankOn = DataHelper.GetBoolean(objDataReader, "Is UV Collection Tank On") = False Then
					settingsChanged = True
				End If
				objSettings.RefreshModeEndTime = DataHelper.GetDateTime(objDataReader, "Refresh Mode End Time")
				If PreviousSettings.RefreshModeEndTime = DataHelper.GetDateTime(objDataReader, "Refresh Mode End Time") = False Then
					settingsChanged = True
				End If
				objSettings.UvColdMaxFiltrationValue = DataHelper.GetInteger(objDataReader, "Uv Cold Max Filtration Value", 0)
				If PreviousSettings.UvColdMaxFiltrationValue = DataHelper.GetInteger(objDataReader, "Uv Cold Max Filtration Value", 0) = False Then
					settingsChanged = True
				End If
				objSettings.UvColdMaxRecirculationValue = DataHelper.GetInteger(objDataReader, "Uv Cold Max Recirc Value", 0)
				If PreviousSettings.UvColdMaxRecirculationValue = DataHelper.GetInteger(objDataReader, "Uv Cold Max Recirc Value", 0) = False Then
					settingsChanged = True
				End If
				objSettings.UvColdSensorFaultMinimum = DataHelper.GetInteger(objDataReader, "Uv Cold Sensor Fault Minimum", 0)
				If PreviousSettings.UvColdSensorFaultMinimum = DataHelper.GetInteger(objDataReader, "Uv Cold Sensor Fault Minimum", 0) = False Then
					settingsChanged = True
				End If
				objSettings.UvCollectionMaxValue = DataHelper.GetInteger(objDataReader, "Uv Collection Max Value", 0)
				If PreviousSettings.UvCollectionMaxValue = DataHelper.GetInteger(objDataReader, "Uv Collection Max Value", 0) = False Then
					settingsChanged = True
				End If
				objSettings.UvCollectionSensorFaultMinimum = DataHelper.GetInteger(objDataReader, "Uv Collection Sensor Fault Minimum", 0)
				If PreviousSettings.UvCollectionSensorFaultMinimum = DataHelper.GetInteger(objDataReader, "Uv Collection Sensor Fault Minimum", 0) = False Then
					settingsChanged = True
				End If
				objSettings.WaterTypeBeingDispensed = DataHelper.GetInteger(objDataReader, "Water Type Being Dispensed", 0)
				If PreviousSettings.WaterTypeBeingDispensed = DataHelper.GetInteger(objDataReader, "Water Type Being Dispensed", 0) = False Then
					settingsChanged = True
				End If
				' This is set last, so a parse error on any field leaves the result False.
				currentReadingsFound = True
			End If
		Catch ex As Exception
			LogException(ex)
		End Try

		' Closing sits outside the Try, so the reader and response are closed after a parse error
		' too.
		objDataReader.Close()
		Response.Close()
		' This overwrites the list from any earlier call in the same run, even with an empty list
		' when no record was read.
		SkywellUpdate.SkywellTelemetry.CurrentReadings = currentReadingList
		' The cache takes the snapshot whenever one was started, so the next comparison is against
		' this record.
		If objSettings Is Nothing = False Then
			PreviousSettings = objSettings
		End If
		' Settings travel in the update only when at least one field differed from the cached
		' values.
		If settingsChanged = True Then
			SkywellUpdate.SkywellTelemetry.SkywellSettings = objSettings
		End If

		Return currentReadingsFound
	End Function

	''' <summary>
	''' Replays one past day's log row by row. It collects every reading per timestamp for a daily
	''' summary and appends an event whenever a fault or state turns on. PreviousStatus carries each
	''' event type's state between rows, files and calls; the results go into the caller's lists.
	''' </summary>
	Private Sub ProcessFullLog(ByVal Response As FtpWebResponse, ByVal SkywellUpdate As TelemetryUpdate, ByVal PreviousStatus As Dictionary(Of SkywellEvent.SkywellEventTypes, Boolean), ByVal ReadingHistoryList As List(Of SkywellReadingHistory), ByVal EventList As List(Of SkywellEvent))
		Dim historyUpdate As New TelemetryUpdate(MfpDevice.DeviceTypes.Skywell)
		Dim readingDictionary As New Dictionary(Of Tuple(Of DateTime, SkywellReading.SkywellReadingTypes), Double)
		Dim lstNewEvents As New List(Of SkywellEvent)
		Dim readingDate As DateTime
		Dim objDataReader As New DelimitedDataReader(Response.GetResponseStream)

		' GetOrdinal gives -1 for an absent column, so only logs without a Filter 1 Life Remaining
		' column are read; the others are closed untouched.
		If objDataReader.GetOrdinal("Filter 1 Life Remaining") = -1 Then
			While objDataReader.Read = True
				Try
					' A row that fails to parse is logged and skipped, and any readings it added
					' before the failure stay.
					readingDate = DataHelper.GetDateTime(objDataReader, "DateTime")
					For Each objEnum As SkywellReading.SkywellReadingTypes In [Enum].GetValues(GetType(SkywellReading.SkywellReadingTypes))
						Dim itemTuple As Tuple(Of DateTime, SkywellReading.SkywellReadingTypes) = Tuple.Create(readingDate, objEnum)
						' For a repeated timestamp, only the first row's value is kept.
						If readingDictionary.ContainsKey(itemTuple) = False Then
							readingDictionary.Add(itemTuple, GetReadingValue(objEnum, objDataReader))
						End If
					Next
					' CheckEvent must run before UpdateStatus: it compares this row against the
					' previous row's state, and UpdateStatus then records this row. In the reverse
					' order, a newly raised fault would already be stored as on and would never
					' produce an event.
					For Each objEnum As SkywellEvent.SkywellEventTypes In [Enum].GetValues(GetType(SkywellEvent.SkywellEventTypes))
						CheckEvent(readingDate, objEnum, objDataReader, PreviousStatus, lstNewEvents)
						UpdateStatus(objEnum, objDataReader, PreviousStatus)
					Next
				Catch ex As Exception
					LogException(ex)
				End Try
			End While
			' Results are appended, so several replayed days accumulate into one update.
			ReadingHistoryList.AddRange(SummarizeReadings(readingDictionary))
			EventList.AddRange(lstNewEvents)
		End If
		Response.Close()
		objDataReader.Close()
	End Sub

	''' <summary>
	''' Appends one event stamped with the row's time when IsEventTriggered reports a rising edge,
	''' with the value taken from GetEventValue. The list argument is added to, not replaced.
	''' </summary>
	Public Sub CheckEvent(ByVal EventDateTime As DateTime, ByVal EventType As SkywellEvent.SkywellEventTypes, ByVal Input As DelimitedDataReader, ByVal CurrentStatus As Dictionary(Of SkywellEvent.SkywellEventTypes, Boolean), ByVal EventDictionary As List(Of SkywellEvent))
		Dim objSkywellEvent As SkywellEvent

		If IsEventTriggered(EventType, Input, CurrentStatus) = True Then
			objSkywellEvent = New SkywellEvent
			objSkywellEvent.EventDateTime = EventDateTime
			objSkywellEvent.EventType = EventType
			objSkywellEvent.Value = GetEventValue(EventType, Input)
			EventDictionary.Add(objSkywellEvent)
		End If
	End Sub

	''' <summary>
	''' Collapses all rows of one log into one history entry per reading type. Every entry is dated
	''' with the date part of the first key enumerated, so the rows are treated as a single day. An
	''' empty dictionary gives an empty list.
	''' </summary>
	Private Function SummarizeReadings(ByVal ReadingDictionary As Dictionary(Of Tuple(Of DateTime, SkywellReading.SkywellReadingTypes), Double)) As List(Of SkywellReadingHistory)
		Dim ReadingHistoryList As New List(Of SkywellReadingHistory)
		Dim objSkywellReadingHistory As SkywellReadingHistory
		Dim dblMin As Double
		Dim dblMax As Double
		Dim dblAverage As Double
		Dim readingDate As DateTime

		If ReadingDictionary.Count > 0 Then
			readingDate = ReadingDictionary.Keys.FirstOrDefault.Item1
			For Each objEnum As SkywellReading.SkywellReadingTypes In [Enum].GetValues(GetType(SkywellReading.SkywellReadingTypes))
				' Example: values 2, 4 and 9 stored for a type give Min 2, Max 9 and Average 5.
				dblMin = Me.GetMinimumValue(ReadingDictionary, objEnum)
				dblMax = Me.GetMaximumValue(ReadingDictionary, objEnum)
				dblAverage = Me.GetAverageValue(ReadingDictionary, objEnum)

				objSkywellReadingHistory = New SkywellReadingHistory
				objSkywellReadingHistory.ReadingDate = readingDate.Date
				objSkywellReadingHistory.ReadingType = objEnum
				objSkywellReadingHistory.Min = dblMin
				objSkywellReadingHistory.Max = dblMax
				objSkywellReadingHistory.Average = dblAverage
				ReadingHistoryList.Add(objSkywellReadingHistory)
			Next
		End If

		Return ReadingHistoryList
	End Function

	''' <summary>
	''' Minimum of the values stored for one reading type across all timestamps. When the type has
	''' no values, Nothing converts to 0 for Double. The query runs once for Count and again for
	''' Min.
	''' </summary>
	Private Function GetMinimumValue(ByVal ReadingDictionary As Dictionary(Of Tuple(Of DateTime, SkywellReading.SkywellReadingTypes), Double), ByVal ReadingType As SkywellReading.SkywellReadingTypes) As Double
		Dim typeSearch = From objRow In ReadingDictionary Where objRow.Key.Item2 = ReadingType
		If typeSearch.Count = 0 Then
			Return Nothing
		Else
			Return typeSearch.Min(Function(objRow) objRow.Value)
		End If
	End Function

	''' <summary>
	''' Maximum for one reading type, with 0 when the type has no values; the query is enumerated
	''' twice, like the minimum.
	''' </summary>
	Private Function GetMaximumValue(ByVal ReadingDictionary As Dictionary(Of Tuple(Of DateTime, SkywellReading.SkywellReadingTypes), Double), ByVal ReadingType As SkywellReading.SkywellReadingTypes) As Double
		Dim typeSearch = From objRow In ReadingDictionary Where objRow.Key.Item2 = ReadingType
		If typeSearch.Count = 0 Then
			Return Nothing
		Else
			Return typeSearch.Max(Function(objRow) objRow.Value)
		End If
	End Function

	''' <summary>
	''' Arithmetic mean for one reading type, with 0 when the type has no values.
	''' </summary>
	Private Function GetAverageValue(ByVal ReadingDictionary As Dictionary(Of Tuple(Of DateTime, SkywellReading.SkywellReadingTypes), Double), ByVal ReadingType As SkywellReading.SkywellReadingTypes) As Double
		Dim typeSearch = From objRow In ReadingDictionary Where objRow.Key.Item2 = ReadingType

		If typeSearch.Count = 0 Then
			Return Nothing
		Else
			Return typeSearch.Average(Function(objRow) objRow.Value)
		End If
	End Function

	''' <summary>
	''' Emits a reading only when it is new or has changed, unless RefreshCache forces it, and keeps
	''' the cache in step. Example: a cached ColdTemperature of 4.0 and a row value of 4.0 emit
	''' nothing. A value of 4.5 replaces the cached entry and is added to Readings.
	''' </summary>
	Private Sub SetCurrentReading(ByVal ReadingType As SkywellReading.SkywellReadingTypes, ByVal Input As DelimitedDataReader, ByVal PreviousReadingList As SkywellReadingsList, ByVal RefreshCache As Boolean, ByVal Readings As List(Of SkywellReading))
		Dim dataValid As Boolean = True
		Dim dblReadingValue As Double
		Dim objSkywellReading As SkywellReading
		Dim previousReading As SkywellReading = Nothing

		dblReadingValue = GetReadingValue(ReadingType, Input)
		' The cached reading for this type is looked up only when the list has entries.
		If PreviousReadingList.Count > 0 AndAlso PreviousReadingList.Contains(ReadingType) = True Then
			previousReading = PreviousReadingList(ReadingType)
		End If

		If previousReading Is Nothing = True OrElse RefreshCache = True OrElse previousReading.Value = dblReadingValue = False Then
			' refresh cache OK There is no previous reading or refresh cache = True
			objSkywellReading = New SkywellReading
			objSkywellReading.ReadingType = ReadingType
			objSkywellReading.Value = dblReadingValue
			Dim blnExists As Boolean = True
			' The old entry is removed first so the cache holds one reading per type.
			If PreviousReadingList.Exists(objSkywellReading.ReadingType) = True Then
				PreviousReadingList.Remove(objSkywellReading.ReadingType)
			End If
			PreviousReadingList.Add(objSkywellReading)
			Readings.Add(objSkywellReading)
		End If
	End Sub

	''' <summary>
	''' Turns a map keyed by time and event type into one event per key, carrying the mapped value;
	''' the order follows the dictionary's key enumeration.
	''' </summary>
	Private Function SetEventList(ByVal EventDictionary As Dictionary(Of Tuple(Of DateTime, SkywellEvent.SkywellEventTypes), Double)) As List(Of SkywellEvent)
		Dim objEvent As SkywellEvent
		Dim resultList As New List(Of SkywellEvent)

		For Each objKey As Tuple(Of DateTime, SkywellEvent.SkywellEventTypes) In EventDictionary.Keys
			objEvent = New SkywellEvent
			objEvent.EventDateTime = objKey.Item1
			objEvent.EventType = objKey.Item2
			objEvent.Value = EventDictionary.Item(objKey)
			resultList.Add(objEvent)
		Next

		Return resultList
	End Function

	''' <summary>
	''' Records the current on/off state for an event type and adds the type on first sight. After
	''' each row, the map holds that row's states.
	''' </summary>
	Private Sub UpdateStatus(ByVal EventType As SkywellEvent.SkywellEventTypes, ByVal Input As DelimitedDataReader, ByVal CurrentStatus As Dictionary(Of SkywellEvent.SkywellEventTypes, Boolean))
		Dim blnStatus = GetEventTypeStatus(EventType, Input)

		If CurrentStatus.ContainsKey(EventType) = True Then
			If CurrentStatus.Item(EventType) = blnStatus = False Then
				CurrentStatus.Item(EventType) = blnStatus
			End If
		Else
			CurrentStatus.Add(EventType, blnStatus)
		End If
	End Sub

	''' <summary>
	''' Maps each reading type to its log column. A type with no Case returns 0, the default for
	''' Double.
	''' </summary>
	Private Function GetReadingValue(ByVal ReadingType As SkywellReading.SkywellReadingTypes, ByVal Input As DelimitedDataReader) As Double
		Select Case ReadingType
			Case SkywellReading.SkywellReadingTypes.AmbientHumidity
				Return DataHelper.GetDouble(Input, "Ambient Humidity")
			Case SkywellReading.SkywellReadingTypes.AmbientTemperature
				Return DataHelper.GetDouble(Input, "Ambient Temp Degrees C")
			Case SkywellReading.SkywellReadingTypes.BoosterPumpBlockageCounterMax
				Return DataHelper.GetDouble(Input, "Booster Pump Blockage Counter Max")
			Case SkywellReading.SkywellReadingTypes.ColdTankLevel
				Return DataHelper.GetDouble(Input, "Cold Tank Level")
			Case SkywellReading.SkywellReadingTypes.ColdTemperature
				Return DataHelper.GetDouble(Input, "Cold Temp Degrees C")
			Case SkywellReading.SkywellReadingTypes.CollectionTankLevel
				Return DataHelper.GetDouble(Input, "Collection Tank Level")
			Case SkywellReading.SkywellReadingTypes.DefrostTemperature
				Return DataHelper.GetDouble(Input, "Defrost Temp Degrees C")
			Case SkywellReading.SkywellReadingTypes.DehumidifierFanLoad
				Return DataHelper.GetDouble(Input, "Dehumidifier Fan Load")
			Case SkywellReading.SkywellReadingTypes.FanSpeed
				Return DataHelper.GetDouble(Input, "Fan Speed Pct")
			Case SkywellReading.SkywellReadingTypes.HeatSinkTemperature
				Return DataHelper.GetDouble(Input, "Heat Sink Degrees C")
			Case SkywellReading.SkywellReadingTypes.HotTankBottomTemperature
				Return DataHelper.GetDouble(Input, "Hot Tank Bottom Degrees C")
			Case SkywellReading.SkywellReadingTypes.HotTankTopTemperature
				Return DataHelper.GetDouble(Input, "Hot Tank Top Degrees C")
			Case SkywellReading.SkywellReadingTypes.HotTemperature
				Return DataHelper.GetDouble(Input, "Hot Temp Degrees C")
			Case SkywellReading.SkywellReadingTypes.HotWaterLevel
				Return DataHelper.GetDouble(Input, "Hot Water Level")
			Case SkywellReading.SkywellReadingTypes.PhValue
				Return DataHelper.GetDouble(Input, "Ph Value")
			Case SkywellReading.SkywellReadingTypes.UV1SensorValue
				Return DataHelper.GetDouble(Input, "UV 1 Sensor Value")
			Case SkywellReading.SkywellReadingTypes.UV2SensorValue
				Return DataHelper.GetDouble(Input, "UV 2 Sensor Value")
			Case SkywellReading.SkywellReadingTypes.WaterDispensed
				Return DataHelper.GetDouble(Input, "Water Dispensed L")
			Case SkywellReading.SkywellReadingTypes.WaterGenerated
				Return DataHelper.GetDouble(Input, "Water Generated L")
		End Select
	End Function

	''' <summary>
	''' Picks the measurement reported with an event. Types with no related measurement return
	''' Integer.MinValue widened to Double; a type with no Case returns 0.
	''' </summary>
	Private Function GetEventValue(ByVal EventType As SkywellEvent.SkywellEventTypes, ByVal Input As DelimitedDataReader) As Double
		Select Case EventType
			Case SkywellEvent.SkywellEventTypes.BoosterPumpBlockageFault
				Return DataHelper.GetDouble(Input, "Booster Pump Blockage Counter Max")
			Case SkywellEvent.SkywellEventTypes.CollectionDoorOpen
				Return Integer.MinValue
			Case SkywellEvent.SkywellEventTypes.EmptyTank
				Return Integer.MinValue
			Case SkywellEvent.SkywellEventTypes.Ozone1Fault
				Return Integer.MinValue
			Case SkywellEvent.SkywellEventTypes.Ozone2Fault
				Return Integer.MinValue
			Case SkywellEvent.SkywellEventTypes.PhFault
				Return DataHelper.GetDouble(Input, "Ph Value")
			Case SkywellEvent.SkywellEventTypes.RecirculationError
				Return DataHelper.GetDouble(Input, "Cold Tank Level")
			Case SkywellEvent.SkywellEventTypes.ServiceMode
				Return Integer.MinValue
			Case SkywellEvent.SkywellEventTypes.TdsFault
				Return Integer.MinValue
			Case SkywellEvent.SkywellEventTypes.Uv1Fault
				Return DataHelper.GetDouble(Input, "UV 1 Sensor Value")
			Case SkywellEvent.SkywellEventTypes.Uv2Fault
				Return DataHelper.GetDouble(Input, "UV 2 Sensor Value")
		End Select
	End Function

	''' <summary>
	''' Detects a rising edge: True only when the row shows the event on and the stored state is off
	''' or missing. Example for one fault over five rows: off, on, on, off, on raises events at rows
	''' 2 and 5.
	''' </summary>
	Private Function IsEventTriggered(ByVal EventType As SkywellEvent.SkywellEventTypes, ByVal Input As DelimitedDataReader, ByVal CurrentStatus As Dictionary(Of SkywellEvent.SkywellEventTypes, Boolean)) As Boolean
		Dim eventStatus As Boolean

		eventStatus = GetEventTypeStatus(EventType, Input)
		If eventStatus = True Then
			If CurrentStatus.ContainsKey(EventType) = True Then
				Return CurrentStatus.Item(EventType) = eventStatus = False
			Else
				Return eventStatus
			End If
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Maps each event type to the boolean log column that marks it active; a type with no Case
	''' stays False.
	''' </summary>
	Private Function GetEventTypeStatus(ByVal EventType As SkywellEvent.SkywellEventTypes, ByVal Input As DelimitedDataReader) As Boolean
		Dim result As Boolean

		Select Case EventType
			Case SkywellEvent.SkywellEventTypes.BoosterPumpBlockageFault
				result = DataHelper.GetBoolean(Input, "Booster Pump Blockage Fault")
			Case SkywellEvent.SkywellEventTypes.CollectionDoorOpen
				result = DataHelper.GetBoolean(Input, "Is Collection Door Open")
			Case SkywellEvent.SkywellEventTypes.EmptyTank
				result = DataHelper.GetBoolean(Input, "Is Empty Tank Check")
			Case SkywellEvent.SkywellEventTypes.Ozone1Fault
				result = DataHelper.GetBoolean(Input, "Is Ozone 1 Fault On")
			Case SkywellEvent.SkywellEventTypes.Ozone2Fault
				result = DataHelper.GetBoolean(Input, "Is Ozone 2 Fault On")
			Case SkywellEvent.SkywellEventTypes.PhFault
				result = DataHelper.GetBoolean(Input, "Is Ph Fault On")
			Case SkywellEvent.SkywellEventTypes.RecirculationError
				result = DataHelper.GetBoolean(Input, "Recirculation Error")
			Case SkywellEvent.SkywellEventTypes.ServiceMode
				result = DataHelper.GetBoolean(Input, "Is Service Mode On")
			Case SkywellEvent.SkywellEventTypes.TdsFault
				result = DataHelper.GetBoolean(Input, "Is Tds Fault On")
			Case SkywellEvent.SkywellEventTypes.Uv1Fault
				result = DataHelper.GetBoolean(Input, "Is Uv 1 Fault On")
			Case SkywellEvent.SkywellEventTypes.Uv2Fault
				result = DataHelper.GetBoolean(Input, "Is Uv 2 Fault On")
		End Select

		Return result
	End Function

End Class
