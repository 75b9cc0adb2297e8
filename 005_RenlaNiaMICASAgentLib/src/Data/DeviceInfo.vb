' Describes one device read from a data reader row, and derives its key from the manufacturer,
' model and serial number. The reader constructor is the only constructor, so every instance
' starts from a row. After construction, AddCapabilities fills whichever of the print, copy, scan
' and instant-print default settings are still missing. It passes the device itself to each
' settings constructor.
Imports System.Data.Sql
Imports System.ComponentModel
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.Data.SqlClient
Imports System.Net.NetworkInformation
Imports System.Security.Permissions

Namespace Data
    Public Class DeviceInfo

        Public Sub New(objReader As IDataReader)

            Me.Department = DataHelper.GetString(objReader, "Department")
            Me.Manufacturer = DataHelper.GetString(objReader, "Manufacturer")
            Me.ModelName = DataHelper.GetString(objReader, "ModelName")
            Me.SerialNumber = DataHelper.GetString(objReader, "SerialNumber")
            Me.Name = DataHelper.GetString(objReader, "Name")
            Me.Location = DataHelper.GetString(objReader, "Location")
            Me.IsThirdParty = DataHelper.GetBoolean(objReader, "IsThirdParty")
            Me.NetworkAddress = DataHelper.GetString(objReader, "NetworkAddress")
            Me.MACAddress = DataHelper.GetString(objReader, "MACAddress")
            Me.LastNotification = DataHelper.GetDateTime(objReader, "LastNotification")
            Me.AllowEmailToPrint = DataHelper.GetBoolean(objReader, "AllowEmailToPrint")

            Me.DateAdded = DataHelper.GetDateTime(objReader, "DateAdded")
            Me.DateLastUpdated = DataHelper.GetDateTime(objReader, "DateLastUpdated")

            ' Each enum is parsed from the text of an integer column. RegistrationStatusIndex is
            ' read with 1 as its third argument, where the other columns pass 0.
            Me.ConnectionType = [Enum].Parse(GetType(MfpDevice.MfpConnectionTypes), DataHelper.GetInteger(objReader, "ConnectionType", 0).ToString)
            Me.DeviceType = [Enum].Parse(GetType(MfpDevice.DeviceTypes), DataHelper.GetInteger(objReader, "DeviceTypeIndex", 0).ToString)
            ' RegistrationStatus is read-only, so it is set here through its backing field and
            ' cannot be changed through the property afterwards.
            Me._RegistrationStatus = [Enum].Parse(GetType(MfpDevice.RegistrationStates), DataHelper.GetInteger(objReader, "RegistrationStatusIndex", 1).ToString)

            ' A device flagged as third party is treated as not third party when its manufacturer
            ' equals this literal name. AddCapabilities then builds all four settings for it.
            If Me.IsThirdParty AndAlso Me.Manufacturer = "Sharp" Then
                Me.IsThirdParty = False
            End If
        End Sub
        ''' <summary>
        ''' The key is recomputed on every read, so changing Manufacturer, ModelName or SerialNumber
        ''' changes it.
        ''' </summary>
        Public ReadOnly Property ID As String
            Get
                Return MfpDevice.GetDeviceKey(Me.Manufacturer, Me.ModelName, Me.SerialNumber)
            End Get
        End Property
        Public Property Manufacturer As String
        Public Property ModelName As String
        Public Property SerialNumber As String
        Public Property Name As String
        Public Property Location As String
        ReadOnly Property RegistrationStatus As MfpDevice.RegistrationStates
        Public Property NetworkAddress As String
        Public Property MACAddress As String
        Public Property Department As String
        Public Property IsThirdParty As Boolean
        Public Property LastNotification As Date

        Public Property AllowEmailToPrint As Boolean
        Public Property DateAdded As Date
        Public Property DateLastUpdated As Date
        Public Property ConnectionType As MfpDevice.MfpConnectionTypes
        Public Property DeviceType As MfpDevice.DeviceTypes

        Public Property DefaultPrintSettings As MfpCapabilities.PrintJobSettings
        Public Property DefaultCopySettings As MfpCapabilities.CopyJobSettings
        Public Property DefaultScanSettings As MfpCapabilities.ScanJobSettings
        Public Property DefaultInstantPrintSettings As MfpCapabilities.InstantPrintJobSettings

        ''' <summary>
        ''' Only settings that are still Nothing are built. Calling this again keeps the existing
        ''' settings and retries any left Nothing by an earlier failure.
        ''' </summary>
        Public Sub AddCapabilities()
            If Not Me.IsThirdParty Then
                If Me.DefaultInstantPrintSettings Is Nothing Then
                    ' This construction is not wrapped in a Try, so its exception reaches the
                    ' caller and the print, copy and scan settings are not built.
                    Me.DefaultInstantPrintSettings = New MfpCapabilities.InstantPrintJobSettings(Me)
                End If
                If Me.DefaultPrintSettings Is Nothing Then
                    Try
                        Me.DefaultPrintSettings = New MfpCapabilities.PrintJobSettings(Me)
                    Catch ex As Exception
                        Me.DefaultPrintSettings = Nothing
                    End Try
                End If
                If Me.DefaultCopySettings Is Nothing Then
                    Try
                        Me.DefaultCopySettings = New MfpCapabilities.CopyJobSettings(Me)
                    Catch ex As Exception
                        Me.DefaultCopySettings = Nothing
                    End Try
                End If
                If Me.DefaultScanSettings Is Nothing Then
                    Try
                        Me.DefaultScanSettings = New MfpCapabilities.ScanJobSettings(Me)
                    Catch ex As Exception
                        Me.DefaultScanSettings = Nothing
                    End Try
                End If
            Else
                If Me.DefaultInstantPrintSettings Is Nothing Then
                    Me.DefaultInstantPrintSettings = New MfpCapabilities.InstantPrintJobSettings(Me)
                End If
            End If

        End Sub

    End Class


End Namespace
