' Stores and reads the agent's local SQL Server Compact data: limit groups with their limits, the
' network discovery queue, known computers, per-device page counters, apps, and authorization
' roles with their permissions. Most writes follow one pattern: a public Save method looks up an
' existing row by its natural key, then calls a private Add (INSERT) or Update (UPDATE) method.
' Every query runs on the shared Me.Connection. Each method closes its data reader before it
' issues the next command, so the connection carries only one open reader at a time.
Imports RenlaNia.MICASAgent.Lib.Data.DataHelper

Imports System.Data.SqlServerCe

Namespace Data

	Partial Public Class SqlCeProvider
		Implements IDisposable

		''' <summary>
		''' Inserts one limit row under a group. The row is identified by the group ID plus the
		''' limit, property and value type indexes, which UpdateLimit uses as its match key.
		''' </summary>
		Private Sub AddLimit(LimitGroupID As Guid, Limit As Limit)
			Dim SQL As String = _
				"INSERT INTO LimitGroupLimitList " & _
		"(LimitGroupID, LimitTypeIndex, PropertyTypeIndex, ValueTypeIndex, Value) " & _
		"VALUES (@LimitGroupID, @LimitTypeIndex, @PropertyTypeIndex,@ValueTypeIndex, @Value) "

			ExecuteNonQuery(Me.Connection, SQL, _
											New SqlCeParameter("@LimitGroupID", LimitGroupID), _
											New SqlCeParameter("@LimitTypeIndex", Limit.LimitType), _
											New SqlCeParameter("@PropertyTypeIndex", Limit.PropertyType), _
											New SqlCeParameter("@ValueTypeIndex", Limit.ValueType), _
											New SqlCeParameter("@Value", Limit.Value))
		End Sub

		''' <summary>
		''' Changes only Value on the row that matches all four key columns. When no row matches,
		''' the UPDATE affects nothing and no row is inserted.
		''' </summary>
		Private Sub UpdateLimit(LimitGroupID As Guid, Limit As Limit)
			Dim SQL As String = _
				"UPDATE LimitGroupLimitList SET Value = @Value " & _
		"WHERE LimitGroupID = @LimitGroupID AND LimitTypeIndex = @LimitTypeIndex " & _
		"AND PropertyTypeIndex = @PropertyTypeIndex AND ValueTypeIndex = @ValueTypeIndex "

			ExecuteNonQuery(Me.Connection, SQL, _
										New SqlCeParameter("@LimitGroupID", LimitGroupID), _
										New SqlCeParameter("@LimitTypeIndex", Limit.LimitType), _
										New SqlCeParameter("@PropertyTypeIndex", Limit.PropertyType), _
										New SqlCeParameter("@ValueTypeIndex", Limit.ValueType), _
										New SqlCeParameter("@Value", Limit.Value))
		End Sub

		''' <summary>
		''' Builds the groups in two passes. The first pass reads all groups ordered by Name into a
		''' dictionary keyed by ID. When IncludeLimit is set, the second pass attaches each limit
		''' row to its group by LimitGroupID. The dictionary's Add throws if two group rows share an
		''' ID.
		''' </summary>
		Public Function ListLimitGroups(IncludeLimit As Boolean) As LimitGroup()
			Dim LimitGroups As New Dictionary(Of Guid, LimitGroup)
			Dim SQL As String
			Dim DataReader As IDataReader

			SQL = "SELECT * FROM LimitGroups ORDER BY Name ASC"
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL)

			While (DataReader.Read())
				LimitGroups.Add(DataHelper.GetGUID(DataReader, "ID"), New LimitGroup(DataReader))
			End While

			' The reader must be closed here, because the limits query reuses the same connection.
			DataReader.Close()

			If IncludeLimit Then
				SQL = "SELECT * FROM LimitGroupLimitList ORDER BY LimitGroupID"
				DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL)

				While DataReader.Read
					' A limit whose LimitGroupID matches no loaded group is skipped silently
					' rather than raising a missing-key error.
					If LimitGroups.ContainsKey(DataHelper.GetGUID(DataReader, "LimitGroupID")) Then
						LimitGroups(DataHelper.GetGUID(DataReader, "LimitGroupID")).LimitList.Add(New Limit(DataReader))
					End If
				End While

				DataReader.Close()
			End If


			Return LimitGroups.Values.ToArray()
		End Function


		''' <summary>
		''' Deletes the group's limit rows before the group itself, so no limit is left pointing at
		''' a removed group. A missing ID simply deletes nothing.
		''' </summary>
		Public Sub DeleteLimitGroup(ID As Guid)

			Dim SQL As String

			SQL = "DELETE FROM LimitGroupLimitList WHERE LimitGroupID = @LimitGroupID"
			SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL, _
				New SqlCeParameter("@LimitGroupID", ID))

			SQL = "DELETE FROM LimitGroups WHERE ID = @ID"
			SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL, _
				New SqlCeParameter("@ID", ID))

		End Sub

		''' <summary>
		''' Writes only when GetMfpHelperSettings returns settings. The settings object serves only
		''' as that check and is not read further.
		''' </summary>
		Public Sub SaveVerifyRegistrationVersion(Version As Version)
			Dim SQL As String
			Dim Settings As MfpHelperSettings = GetMfpHelperSettings()

			If Not Settings Is Nothing Then
				' The UPDATE has no WHERE clause, so it sets these two columns on every row of the
				' System table.
				SQL = "UPDATE System SET VerifyRegistrationVersion = @VerifyRegistrationVersion, " & _
  "VerifyRegistrationDateLastUpdated = @VerifyRegistrationDateLastUpdated "
				SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL, _
					New SqlCeParameter("@VerifyRegistrationVersion", Globals.ToLongString(Version)), _
					New SqlCeParameter("@VerifyRegistrationDateLastUpdated", Now))
			End If

		End Sub

		''' <summary>
		''' Upserts keyed on IPAddress. An address already queued goes to UpdateDiscoveryQueue;
		''' otherwise a new row is inserted.
		''' </summary>
		Public Sub SaveDiscoveryQueue(DiscoveryQueue As DiscoveryQueueItem)
			Dim ExistingDiscoveryQueue As DiscoveryQueueItem = Nothing

			ExistingDiscoveryQueue = GetDiscoveryQueue(DiscoveryQueue.IPAddress)

			If Not ExistingDiscoveryQueue Is Nothing Then
				UpdateDiscoveryQueue(DiscoveryQueue)
			Else
				AddDiscoveryQueue(DiscoveryQueue)
			End If

		End Sub

		''' <summary>
		''' Returns the first row for the address, or Nothing when the address is not in the queue.
		''' </summary>
		Public Function GetDiscoveryQueue(IPAddress As String) As DiscoveryQueueItem
			Dim DataReader As IDataReader
			Dim DiscoveryQueue As DiscoveryQueueItem = Nothing
			Dim SQL As String = _
					"SELECT * FROM DiscoveryQueue WHERE IPAddress = @IPAddress "

			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL, _
					New SqlCeParameter("@IPAddress", IPAddress))

			If DataReader.Read Then
				DiscoveryQueue = New DiscoveryQueueItem(DataReader)
			End If

			DataReader.Close()

			Return DiscoveryQueue

		End Function

		''' <summary>
		''' Sets no UpdatedDateTime, so a new entry stays out of the since-filtered progress query
		''' until UpdateDiscoveryQueue stamps it.
		''' </summary>
		Private Sub AddDiscoveryQueue(DiscoveryQueue As DiscoveryQueueItem)
			Dim SQL As String = _
						"INSERT INTO DiscoveryQueue   " & _
									"(IPAddress, SortableAddress, State, ConnectionInfo, Comment) " & _
									"VALUES   " & _
									"(@IPAddress, @SortableAddress, @State, @ConnectionInfo, @Comment) "

			SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL,
					New SqlCeParameter("@IPAddress", DiscoveryQueue.IPAddress),
					New SqlCeParameter("@SortableAddress", DiscoveryQueue.Sortable),
					New SqlCeParameter("@ConnectionInfo", DiscoveryQueue.ConnectionInfo),
					New SqlCeParameter("@State", DiscoveryQueue.State),
					New SqlCeParameter("@Comment", DiscoveryQueue.Comment))
		End Sub

		''' <summary>
		''' Changes only State and Comment, and stamps UpdatedDateTime with the local clock.
		''' SortableAddress and ConnectionInfo keep their inserted values.
		''' </summary>
		Public Sub UpdateDiscoveryQueue(DiscoveryQueue As DiscoveryQueueItem)
			Dim SQL As String = _
						"UPDATE DiscoveryQueue SET State=@State, " & _
									"    Comment=@Comment, " & _
									"    UpdatedDateTime=@Now " & _
									"WHERE IPAddress=@IPAddress "

			SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL, _
					New SqlCeParameter("@IPAddress", DiscoveryQueue.IPAddress), _
					New SqlCeParameter("@State", DiscoveryQueue.State), _
					New SqlCeParameter("@Comment", DiscoveryQueue.Comment), _
					New SqlCeParameter("@Now", Now))

		End Sub


		''' <summary>
		''' Returns True only when the queue has rows and at least one of them is still Queued.
		''' Example: 10 rows with 4 not Queued gives True; 10 of 10 not Queued gives False; an empty
		''' table gives False.
		''' </summary>
		Public Function GetDiscoveryInProgress() As Boolean
			Dim SQL As String
			Dim CountInProgress As Integer
			Dim CountTotal As Integer

			SQL = "SELECT COUNT(*) FROM DiscoveryQueue WHERE State <> @QueuedStatus "
			CountInProgress = Convert.ToInt32(SqlCeHelper.ExecuteScalar(Me.Connection, SQL, _
					New SqlCeParameter("@QueuedStatus", DiscoveryQueueItem.Status.Queued)))

			SQL = "SELECT COUNT(*) FROM DiscoveryQueue "
			CountTotal = Convert.ToInt32(SqlCeHelper.ExecuteScalar(Me.Connection, SQL))

			' Equal counts mean that no row is left in the Queued state.
			If (CountTotal = 0 OrElse CountTotal = CountInProgress) Then
				Return False
			End If

			Return True

		End Function

		Private Function GetDiscoveryProgress() As DiscoveryProgress
			Dim Progress As New DiscoveryProgress
			Dim SQL As String
			Dim DataReader As IDataReader

			SQL = "SELECT * FROM DiscoveryQueue WHERE State = @QueuedStatus ORDER BY UpdatedDateTime DESC"
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL, _
						New SqlCeParameter("@QueuedStatus", DiscoveryQueueItem.Status.Found))

			While (DataReader.Read())
				Progress.Items.Add(New DiscoveryQueueItem(DataReader))
			End While
			DataReader.Close()

			' Both counts cover the whole table, independent of the Items query. Example: 50 rows
			' with 20 past Queued gives ItemCount 50 and ItemProgress 20.
			SQL = "SELECT COUNT(*) FROM DiscoveryQueue "
			Progress.ItemCount = Convert.ToInt32(SqlCeHelper.ExecuteScalar(Me.Connection, SQL))

			SQL = "SELECT COUNT(*) FROM DiscoveryQueue WHERE State <> @QueuedStatus "
			Progress.ItemProgress = Convert.ToInt32(SqlCeHelper.ExecuteScalar(Me.Connection, SQL, _
					New SqlCeParameter("@QueuedStatus", DiscoveryQueueItem.Status.Queued)))

			Return Progress

		End Function

		''' <summary>
		''' Returns only found entries stamped at or after SinceDateTime, while ItemCount and
		''' ItemProgress still count the whole queue. This lets a caller poll for new results
		''' incrementally.
		''' </summary>
		Public Function GetDiscoveryProgress(SinceDateTime As DateTime) As DiscoveryProgress
			Dim Progress As New DiscoveryProgress
			Dim SQL As String
			Dim DataReader As IDataReader

			' An unset DateTime (Nothing, which is DateTime.MinValue) falls back to the unfiltered
			' overload, which returns every found entry.
			If SinceDateTime = Nothing Then
				Return GetDiscoveryProgress()
			End If

			SQL = "SELECT * FROM DiscoveryQueue WHERE State = @QueuedStatus " & _
										"AND UpdatedDateTime IS NOT NULL " & _
										"AND UpdatedDateTime >= @SinceDateTime " & _
										"ORDER BY UpdatedDateTime DESC"
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL, _
						New SqlCeParameter("@QueuedStatus", DiscoveryQueueItem.Status.Found), _
						New SqlCeParameter("@SinceDateTime", SinceDateTime))

			While (DataReader.Read())
				Progress.Items.Add(New DiscoveryQueueItem(DataReader))
			End While
			DataReader.Close()

			SQL = "SELECT COUNT(*) FROM DiscoveryQueue "
			Progress.ItemCount = Convert.ToInt32(SqlCeHelper.ExecuteScalar(Me.Connection, SQL))

			SQL = "SELECT COUNT(*) FROM DiscoveryQueue WHERE State <> @QueuedStatus "
			Progress.ItemProgress = Convert.ToInt32(SqlCeHelper.ExecuteScalar(Me.Connection, SQL, _
					New SqlCeParameter("@QueuedStatus", DiscoveryQueueItem.Status.Queued)))

			Return Progress

		End Function

		''' <summary>
		''' Returns the entries still waiting, in SortableAddress order rather than IPAddress text
		''' order.
		''' </summary>
		Public Function ListDiscoveryQueue() As List(Of DiscoveryQueueItem)
			Dim DiscoveryQueue As New List(Of DiscoveryQueueItem)
			Dim SQL As String
			Dim DataReader As IDataReader

			SQL = "SELECT * FROM DiscoveryQueue WHERE State = @QueuedStatus ORDER BY SortableAddress"
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL, _
						New SqlCeParameter("@QueuedStatus", DiscoveryQueueItem.Status.Queued))

			While (DataReader.Read())
				DiscoveryQueue.Add(New DiscoveryQueueItem(DataReader))
			End While
			DataReader.Close()

			Return DiscoveryQueue
		End Function

		''' <summary>
		''' Streams the same waiting entries as ListDiscoveryQueue to Callback in growing batches.
		''' Each callback runs synchronously on the calling thread while the reader is still open.
		''' </summary>
		Public Sub ListDiscoveryQueueAsync(Callback As DiscoveryQueueItemDelegate)
			Dim SQL As String
			Dim DataReader As IDataReader
			Dim DiscoveryQueueBuffer As New List(Of DiscoveryQueueItem)
			' Batch sizes double from 1 up to a cap of 128. With 300 waiting rows, the batches are
			' 1, 2, 4, 8, 16, 32, 64 and 128 (255 rows), and the final 45 are flushed after the
			' loop.
			Dim CallBackThreshold As Integer = 1

			SQL = "SELECT * FROM DiscoveryQueue WHERE State = @QueuedStatus ORDER BY SortableAddress"
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL, _
						New SqlCeParameter("@QueuedStatus", DiscoveryQueueItem.Status.Queued))

			'Prime the pump so we dont take so long to add items to the list
			While (DataReader.Read())
				DiscoveryQueueBuffer.Add(New DiscoveryQueueItem(DataReader))

				If DiscoveryQueueBuffer.Count >= CallBackThreshold Then
					Callback.Invoke(DiscoveryQueueBuffer)

					' A fresh list is made after each callback, so the callback can keep the list
					' it received without later rows being appended to it.
					DiscoveryQueueBuffer = New List(Of DiscoveryQueueItem)

					If CallBackThreshold < 128 Then
						CallBackThreshold *= 2
					End If

				End If

			End While


			' Flushes the last partial batch. The callback is never called with an empty list,
			' including when no rows are queued.
			If DiscoveryQueueBuffer.Count > 0 Then
				Callback.Invoke(DiscoveryQueueBuffer)
			End If

			DataReader.Close()

		End Sub

		''' <summary>
		''' Removes every queue entry regardless of state, which also resets the counts returned by
		''' the progress methods to zero.
		''' </summary>
		Public Sub ClearDiscoveryQueue()
			Dim DiscoveryProgress As New DiscoveryProgress
			Dim SQL As String

			SQL = "DELETE FROM DiscoveryQueue "
			SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL)

		End Sub


		''' <summary>
		''' Looks up by exact Name and returns Nothing when absent. SaveComputer uses this lookup to
		''' choose between insert and update.
		''' </summary>
		Public Function GetComputer(Name As String) As Computer
			Dim DataReader As IDataReader
			Dim Computer As Computer = Nothing
			Dim SQL As String = _
					"SELECT * FROM Computers WHERE Name = @Name "

			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL, _
					New SqlCeParameter("@Name", Name))

			If DataReader.Read Then
				Computer = New Computer(DataReader)
			End If

			DataReader.Close()

			Return Computer
		End Function

		''' <summary>
		''' Returns the first computer with the given address, or Nothing. The query does not make
		''' the address unique.
		''' </summary>
		Public Function GetComputerByNetworkAddress(NetworkAddress As String) As Computer
			Dim DataReader As IDataReader
			Dim Computer As Computer = Nothing
			Dim SQL As String = _
					"SELECT * FROM Computers WHERE NetworkAddress = @NetworkAddress"
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL,
																						 New SqlCeParameter("@NetworkAddress", NetworkAddress))

			If DataReader.Read Then
				Computer = New Computer(DataReader)
			End If

			DataReader.Close()

			Return Computer
		End Function


		''' <summary>
		''' Upserts keyed on Name. A computer with a new name is always inserted, even when its
		''' NetworkAddress matches an existing row.
		''' </summary>
		Public Sub SaveComputer(Computer As Computer)
			Dim ExistingComputer As Computer = Nothing

			ExistingComputer = GetComputer(Computer.Name)

			If Not ExistingComputer Is Nothing Then
				UpdateComputer(Computer)
			Else
				AddComputer(Computer)
			End If
		End Sub

		''' <summary>
		''' Parameters are bound by name, so their order in the list need not match the column list.
		''' </summary>
		Private Sub AddComputer(Computer As Computer)
			Dim SQL As String = _
				"INSERT INTO Computers " & _
						"(Name, Description, OperatingSystem, IsAgent, IsCentro, NetworkAddress, CentroSSDPTimeout) " & _
						"VALUES " & _
						"(@Name, @Description, @OperatingSystem, @IsAgent, @IsCentro, @NetworkAddress, @CentroSSDPTimeout) "

			SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL, _
					New SqlCeParameter("@Name", Computer.Name), _
					New SqlCeParameter("@Description", Computer.Description), _
					New SqlCeParameter("@IsAgent", Computer.IsAgent), _
					New SqlCeParameter("@IsCentro", Computer.IsCentro), _
					New SqlCeParameter("@CentroSSDPTimeout", IIf(Computer.CentroSSDPTimeout = Nothing, DBNull.Value, Computer.CentroSSDPTimeout)), _
					New SqlCeParameter("@OperatingSystem", Computer.OperatingSystem), _
					New SqlCeParameter("@NetworkAddress", Computer.NetworkAddress))
		End Sub

		''' <summary>
		''' Overwrites every column except Name, which is the match key. Renaming a computer
		''' therefore goes through AddComputer as a new row.
		''' </summary>
		Private Sub UpdateComputer(Computer As Computer)
			Dim SQL As String = _
				"UPDATE Computers SET Description=@Description, " & _
						"    OperatingSystem=@OperatingSystem, " & _
						"    IsAgent=@IsAgent, " & _
						"    IsCentro=@IsCentro, " & _
						"    NetworkAddress=@NetworkAddress, " & _
						"    CentroSSDPTimeout=@CentroSSDPTimeout " & _
						"WHERE Name=@Name "

			SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL, _
					New SqlCeParameter("@Name", Computer.Name), _
					New SqlCeParameter("@Description", Computer.Description), _
					New SqlCeParameter("@IsAgent", Computer.IsAgent), _
					New SqlCeParameter("@IsCentro", Computer.IsCentro), _
					New SqlCeParameter("@CentroSSDPTimeout", IIf(Computer.CentroSSDPTimeout = Nothing, DBNull.Value, Computer.CentroSSDPTimeout)), _
					New SqlCeParameter("@OperatingSystem", Computer.OperatingSystem), _
					New SqlCeParameter("@NetworkAddress", Computer.NetworkAddress))
		End Sub

		Public Function ListComputers() As List(Of Computer)
			Dim SQL As String
			Dim DataReader As IDataReader
			Dim Computers As New List(Of Computer)
			Dim Computer As Computer

			SQL = "SELECT * FROM Computers ORDER BY Name "
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL)

			While DataReader.Read
				Computer = New Computer(DataReader)
				Computers.Add(Computer)

			End While

			DataReader.Close()

			Return Computers

		End Function

		''' <summary>
		''' Adds one print job's pages to the device's print counter for the job's color type. The
		''' amount is TotalPages times Copies, so 3 pages printed twice adds 6.
		''' </summary>
		Public Sub SaveDeviceCounter(
			ByVal DeviceKey As String,
			ByVal Job As USBPrinterJob)

			Dim ExistingCounter As DeviceCounter = Nothing

			' A color job goes to the Color counter and any other job to Monochrome. The same
			' choice is repeated for the update or insert below.
			ExistingCounter = GetDeviceCounter(DeviceKey, DeviceCounter.JobTypes.Print, IIf(Job.Color, DeviceCounter.ColorTypes.Color, DeviceCounter.ColorTypes.Monochrome))

			If Not ExistingCounter Is Nothing Then
				UpdateDeviceCounter(
					DeviceKey,
					DeviceCounter.JobTypes.Print,
					IIf(Job.Color, DeviceCounter.ColorTypes.Color, DeviceCounter.ColorTypes.Monochrome),
					Job.TotalPages * Job.Copies)
			Else
				AddDeviceCounter(
					DeviceKey,
					DeviceCounter.JobTypes.Print,
					IIf(Job.Color, DeviceCounter.ColorTypes.Color, DeviceCounter.ColorTypes.Monochrome),
					Job.TotalPages * Job.Copies)
			End If

		End Sub

		''' <summary>
		''' General form of the counter save. Count is added to an existing counter, or becomes the
		''' starting value of a new one. It never replaces a stored total.
		''' </summary>
		Public Sub SaveDeviceCounter(
				ByVal DeviceKey As String,
				ByVal JobType As DeviceCounter.JobTypes,
				ByVal ColorType As DeviceCounter.ColorTypes,
				ByVal Count As Integer)

			Dim ExistingCounter As DeviceCounter = Nothing

			ExistingCounter = GetDeviceCounter(DeviceKey, JobType, ColorType)

			If Not ExistingCounter Is Nothing Then
				UpdateDeviceCounter(
				DeviceKey,
				JobType,
				ColorType,
				Count)
			Else
				AddDeviceCounter(
					DeviceKey,
					JobType,
					ColorType,
					Count)
			End If
		End Sub

		''' <summary>
		''' A counter is identified by DeviceKey, job type and color type together. Returns Nothing
		''' when that combination has no row yet.
		''' </summary>
		Public Function GetDeviceCounter(
			ByVal DeviceKey As String,
			ByVal JobType As DeviceCounter.JobTypes,
			ByVal ColorType As DeviceCounter.ColorTypes) As DeviceCounter
			Dim SQL As String
			Dim DataReader As IDataReader
			Dim Counter As DeviceCounter = Nothing

			SQL = "SELECT * FROM DeviceCounters WHERE DeviceKey = @DeviceKey AND " &
					"JobTypeIndex = @JobType AND ColorTypeIndex = @ColorType"
			DataReader = ExecuteReader(Me.Connection, SQL,
					New SqlCeParameter("@DeviceKey", DeviceKey),
					New SqlCeParameter("@JobType", JobType),
					New SqlCeParameter("@ColorType", ColorType))

			If DataReader.Read Then
				Counter = New DeviceCounter(DataReader)
			End If

			DataReader.Close()

			Return Counter
		End Function

		''' <summary>
		''' Creates the counter with Count as its initial value and stamps DateAdded.
		''' DateLastUpdated is left unset until the first increment.
		''' </summary>
		Private Sub AddDeviceCounter(
			ByVal DeviceKey As String,
			ByVal JobType As DeviceCounter.JobTypes,
			ByVal ColorType As DeviceCounter.ColorTypes,
			ByVal Count As Integer)

			Dim SQL As String =
							"INSERT INTO DeviceCounters   " &
							"(DeviceKey, JobTypeIndex, ColorTypeIndex, Count, DateAdded) " &
							"VALUES   " &
							"(@DeviceKey, @JobType, @ColorType, @Count, @DateAdded) "

			ExecuteNonQuery(Me.Connection, SQL,
				New SqlCeParameter("@DeviceKey", DeviceKey),
				New SqlCeParameter("@JobType", JobType),
				New SqlCeParameter("@ColorType", ColorType),
				New SqlCeParameter("@Count", Count),
				New SqlCeParameter("@DateAdded", Now))

		End Sub

		''' <summary>
		''' Increments in SQL, so the stored total is never read back first. Example: a stored 10
		''' plus an increment of 6 becomes 16, and DateLastUpdated is refreshed.
		''' </summary>
		Private Sub UpdateDeviceCounter(
			ByVal DeviceKey As String,
			ByVal JobType As DeviceCounter.JobTypes,
			ByVal ColorType As DeviceCounter.ColorTypes,
			ByVal CountIncrement As Integer)

			Dim SQL As String =
					"UPDATE DeviceCounters SET Count=Count + @CountIncrement, " &
					"    DateLastUpdated=@DateLastUpdated WHERE DeviceKey=@DeviceKey AND " &
					"JobTypeIndex=@JobType AND ColorTypeIndex=@ColorType "

			ExecuteNonQuery(Me.Connection, SQL,
				New SqlCeParameter("@DeviceKey", DeviceKey),
				New SqlCeParameter("@JobType", JobType),
				New SqlCeParameter("@ColorType", ColorType),
				New SqlCeParameter("@CountIncrement", CountIncrement),
				New SqlCeParameter("@DateLastUpdated", Now))

		End Sub

		''' <summary>
		''' Returns all counters for one device, grouped by job type and then color type. The list
		''' is empty for an unknown key.
		''' </summary>
		Public Function ListDeviceCounters(DeviceKey As String) As List(Of DeviceCounter)
			Dim SQL As String
			Dim DataReader As IDataReader
			Dim Counters As New List(Of DeviceCounter)

			SQL = "SELECT * FROM DeviceCounters WHERE DeviceKey = @DeviceKey " &
					"ORDER BY JobTypeIndex, ColorTypeIndex"
			DataReader = ExecuteReader(Me.Connection, SQL,
					New SqlCeParameter("@DeviceKey", DeviceKey))

			While DataReader.Read
				Counters.Add(New DeviceCounter(DataReader))
			End While

			DataReader.Close()

			Return Counters
		End Function


		''' <summary>
		''' Looks up by primary key and returns Nothing when absent.
		''' </summary>
		Public Function GetApp(ID As Guid) As Apps
			Dim SQL As String
			Dim DataReader As IDataReader
			Dim App As Apps = Nothing

			SQL = "SELECT * FROM Apps WHERE ID = @ID "
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL, _
					New SqlCeParameter("@ID", ID))

			If DataReader.Read Then
				App = New Apps(DataReader)
			End If

			DataReader.Close()

			Return App

		End Function

		''' <summary>
		''' Looks up by AppName and returns the first match or Nothing. SaveApp uses this lookup to
		''' resolve an app that arrives without an ID.
		''' </summary>
		Public Function GetAppByName(AppName As String) As Apps
			Dim SQL As String
			Dim DataReader As IDataReader
			Dim App As Apps = Nothing

			SQL = "SELECT * FROM Apps WHERE AppName = @AppName "
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL, _
					New SqlCeParameter("@AppName", AppName))

			If DataReader.Read Then
				App = New Apps(DataReader)
			End If

			DataReader.Close()

			Return App

		End Function

		''' <summary>
		''' Inserts or updates an app and returns the row as it stood before the save, or Nothing
		''' when a new row was inserted. The caller's App.ID is filled in as a side effect.
		''' </summary>
		Public Function SaveApp(App As Apps) As Apps
			Dim SQL As String
			Dim ExistingApp As Apps = Nothing

			'Rules for App/ID: Since it is a primary key, it must be unique.  A name can be aliased over time.

			If App.ID = Nothing Then
				ExistingApp = GetAppByName(App.AppName)
				If ExistingApp Is Nothing Then
					App.ID = Guid.NewGuid
				Else
					App.ID = ExistingApp.ID
				End If
			Else
				ExistingApp = GetApp(App.ID)
			End If

			' Inserts when neither lookup found a row, which includes an ID supplied by the caller
			' that is not yet stored.
			If ExistingApp Is Nothing Then
				SQL = "INSERT INTO Apps   " & _
					"(ID, AppName, FriendlyName, Status, DateAdded) " & _
					"VALUES   " & _
					"(@ID, @AppName, @FriendlyName, @Status, @DateAdded) "
				SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL, _
					New SqlCeParameter("@ID", App.ID), _
					New SqlCeParameter("@AppName", App.AppName), _
					New SqlCeParameter("@FriendlyName", App.FriendlyName), _
					New SqlCeParameter("@Status", App.Status), _
					New SqlCeParameter("@DateAdded", Now))
			Else
				' Writes only when the name, friendly name or status differs. An identical resave
				' changes nothing, and DateLastChanged keeps its old value.
				If Not (ExistingApp.AppName = App.AppName AndAlso ExistingApp.FriendlyName = App.FriendlyName) OrElse
						(Not ExistingApp.Status = App.Status) Then
					' AppName is passed as a parameter but not written, so a name change alone
					' rewrites only FriendlyName, Status and DateLastChanged.
					SQL = "UPDATE Apps SET FriendlyName = @FriendlyName, Status = @Status, DateLastChanged = @DateLastChanged " & _
							"WHERE ID = @ID"
					SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL, _
						New SqlCeParameter("@ID", App.ID), _
						New SqlCeParameter("@AppName", App.AppName), _
						New SqlCeParameter("@FriendlyName", App.FriendlyName), _
						New SqlCeParameter("@Status", App.Status), _
						New SqlCeParameter("@DateLastChanged", Now))

				End If
			End If

			Return ExistingApp

		End Function

		''' <summary>
		''' Sets the app's status to Disabled without deleting the row, so name and ID lookups still
		''' find it.
		''' </summary>
		Public Sub DisableApp(AppID As Guid)
			Dim SQL As String

			SQL = "UPDATE Apps SET Status = @Status, DateLastChanged = @DateLastChanged " & _
				"WHERE ID = @ID"
			SqlCeHelper.ExecuteNonQuery(Me.Connection, SQL, _
				New SqlCeParameter("@ID", AppID), _
				New SqlCeParameter("@Status", Apps.AgentAppStatus.Disabled), _
				New SqlCeParameter("@DateLastChanged", Now))

		End Sub

		''' <summary>
		''' The LEFT JOIN keeps schema entries that have no Apps row; those entries pass the WHERE
		''' through the NULL status. Apps that do exist must match the requested Status.
		''' </summary>
		Public Function ListAppVersionInfo(Status As Apps.AgentAppStatus) As List(Of AppVersionInfo)
			Dim AppVersionInfo As New List(Of AppVersionInfo)
			Dim SQL As String
			Dim DataReader As IDataReader
			Dim Item As AppVersionInfo

			SQL = "SELECT AppSchema.*, " & _
						" Apps.ID, Apps.FriendlyName, Apps.Status " &
						"FROM AppSchema LEFT JOIN Apps ON AppSchema.Name = Apps.AppName " & _
						"WHERE (Apps.Status IS NULL OR Apps.Status = @Status) " & _
						"ORDER BY Name"
			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL,
					New SqlCeParameter("@Status", Status))

			While (DataReader.Read())
				Item = New AppVersionInfo(DataReader)
				AppVersionInfo.Add(Item)

			End While

			DataReader.Close()

			Return AppVersionInfo
		End Function

		''' <summary>
		''' Loads the role by ID, then fills Permissions keyed by ResourceIdentifier. Returns
		''' Nothing without querying permissions when the role does not exist.
		''' </summary>
		Public Function GetAuthorizationRole(ByVal ID As Integer) As AuthorizationRole
			Dim Role As AuthorizationRole = Nothing
			Dim SQL As String = "SELECT * FROM AuthorizationRoles WHERE ID = @ID"
			Dim DataReader As IDataReader

			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL,
												 New SqlCeParameter("@ID", ID))

			If DataReader.Read Then
				Role = New AuthorizationRole(DataReader)
			End If

			' Closed before the permissions query, which reuses the same connection.
			DataReader.Close()

			If Role Is Nothing Then
				Return Nothing
			Else
				SQL = "SELECT * FROM AuthorizationRolePermissions WHERE AuthorizationRoleID = @AuthorizationRoleID"
				DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL,
												 New SqlCeParameter("@AuthorizationRoleID", ID))

				While DataReader.Read
					Role.Permissions.Add(DataHelper.GetString(DataReader, "ResourceIdentifier"), New AuthorizationRolePermission(DataReader))
				End While

				DataReader.Close()
				Return Role
			End If

		End Function

		''' <summary>
		''' Same as the ID overload but matched by Name. The permissions query uses the ID read from
		''' the role row, not the name.
		''' </summary>
		Public Function GetAuthorizationRole(ByVal RoleName As String) As AuthorizationRole
			Dim Role As AuthorizationRole = Nothing
			Dim SQL As String = "SELECT * FROM AuthorizationRoles WHERE Name = @Name"
			Dim DataReader As IDataReader

			DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL,
												 New SqlCeParameter("@Name", RoleName))

			If DataReader.Read Then
				Role = New AuthorizationRole(DataReader)
			End If

			' Closed before the permissions query, which reuses the same connection.
			DataReader.Close()

			If Role Is Nothing Then
				Return Nothing
			Else
				SQL = "SELECT * FROM AuthorizationRolePermissions WHERE AuthorizationRoleID = @AuthorizationRoleID"
				DataReader = SqlCeHelper.ExecuteReader(Me.Connection, SQL,
												 New SqlCeParameter("@AuthorizationRoleID", Role.ID))

				While DataReader.Read
					' Each permission row is keyed by its ResourceIdentifier column, so a caller
					' can look permissions up by resource.
					Role.Permissions.Add(DataHelper.GetString(DataReader, "ResourceIdentifier"), New AuthorizationRolePermission(DataReader))
				End While

				DataReader.Close()

				Return Role
			End If

		End Function

	End Class
End Namespace
