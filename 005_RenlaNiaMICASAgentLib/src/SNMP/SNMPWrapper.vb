' Routes SNMP Get, GetNext and List requests for one MfpDevice to an SNMPv3 helper, a per-call
' SNMPv1 helper, or a simulator for devices flagged as simulators. Each public request method
' picks the backend from the device's SNMPV3Enabled and IsSimulator flags. When SNMPv3 is wanted
' but the helper does not report both enabled and authenticated, the request falls back to SNMPv1.
' Timeout and Retry are copied onto the v1 or v3 helper just before each request, so changes apply
' from the next call. Of the three request methods, only Get passes its results through
' FilterResults.
Imports RenlaNia.MICASAgent.Lib.Data
Imports SnmpSharpNet

Namespace SNMP

    ''' <summary>
    ''' This object will help reduce overalll code required to access the SNMPV1 & SNMPV3 objects within the MICAS Agent.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SNMPWrapper

        ''' <summary>
        ''' Cached SNMPv3 helper, created lazily by SNMPV3Helper from whatever Device holds at first
        ''' use; it is not rebuilt if Device is replaced later.
        ''' </summary>
        Private mobjSNMPV3Helper As SNMPV3

        ''' <summary>
        ''' Both constructors set this to 10000, which is ten seconds.
        ''' </summary>
        Public Property Timeout As Integer ' number of milliseconds
        ''' <summary>
        ''' Only the SNMPv1 path receives this flag; the SNMPv3 helper and the simulator are never
        ''' given it.
        ''' </summary>
        Public Property SuppressExceptions As Boolean = True
        Public Property Retry As Integer = 3
        Public Property Device As MfpDevice

        ''' <summary>
        ''' Selects the operation in the private backend functions; in each of their Select blocks,
        ''' any value other than Get or GetNext runs List.
        ''' </summary>
        Private Enum SNMPCommand
            [Get]
            List
            [GetNext]
        End Enum

        ''' <summary>
        ''' Uses the given device as is and reads no settings, so the SNMPv3 flag and community come
        ''' from the caller's object.
        ''' </summary>
        Public Sub New(Device As MfpDevice)
            Timeout = 10000
            Me.Device = Device
        End Sub

        ''' <summary>
        ''' Used to init the class for SNMPV1 usage.
        ''' </summary>
        ''' <param name="NetworkAddress"></param>
        ''' <param name="SNMPCommunity"></param>
        ''' <remarks></remarks>
        Public Sub New(NetworkAddress As String, SNMPCommunity As String)
            ' Passes an empty SNMPv3 username, which makes the full constructor switch SNMPv3 off
            ' and keep only the community.
            Me.New(NetworkAddress, SNMPCommunity, String.Empty, String.Empty, String.Empty, Nothing, Nothing, String.Empty)
        End Sub

        ''' <summary>
        ''' Used to init the class for SNMPV3 usage.
        ''' </summary>
        ''' <param name="NetworkAddress"></param>
        ''' <param name="SNMPCommunity"></param>
        ''' <param name="SNMPV3Username"></param>
        ''' <param name="SNMPV3AuthenticationKey"></param>
        ''' <param name="SNMPV3PrivacyKey"></param>
        ''' <param name="SNMPV3AuthenticationAlgorithm"></param>
        ''' <param name="SNMPV3PrivacyAlgorithm"></param>
        ''' <param name="SNMPV3ContextName"></param>
        ''' <remarks></remarks>
        Public Sub New(NetworkAddress As String, SNMPCommunity As String, SNMPV3Username As String, SNMPV3AuthenticationKey As String, SNMPV3PrivacyKey As String, SNMPV3AuthenticationAlgorithm As AuthenticationDigests, SNMPV3PrivacyAlgorithm As PrivacyProtocols, SNMPV3ContextName As String)
            ' Unlike the device constructor, this one builds its own MfpDevice holding only the
            ' address and the settings stored below.
            Timeout = 10000
            Device = New MfpDevice
            Device.NetworkAddress = NetworkAddress

            ' DealershipID from the settings store is needed because SetSNMPV3Settings takes it
            ' alongside the community; the provider is disposed as soon as it has been read.
            Dim objMfpHelper As MfpHelperSettings
            Dim objSqlCeProvider As New SqlCeProvider
            objMfpHelper = objSqlCeProvider.GetMfpHelperSettings
            objSqlCeProvider.Dispose()
            objSqlCeProvider = Nothing

            ' An empty username is the only switch: SNMPv3 is disabled and the other SNMPv3
            ' arguments are ignored. The Else branch does not set SNMPV3Enabled itself, so its
            ' value is whatever the new device and SetSNMPV3Settings leave.
            If SNMPV3Username = String.Empty Then
                Device.SNMPV3Enabled = False
                Device.SetSNMPV3Settings(objMfpHelper.DealershipID, SNMPCommunity, String.Empty, String.Empty, String.Empty, Nothing, Nothing, String.Empty)
            Else
                Device.SetSNMPV3Settings(objMfpHelper.DealershipID, SNMPCommunity, SNMPV3Username, SNMPV3AuthenticationKey, SNMPV3PrivacyKey, SNMPV3AuthenticationAlgorithm, SNMPV3PrivacyAlgorithm, SNMPV3ContextName)
            End If

        End Sub

        Private ReadOnly Property SNMPV3Helper As SNMPV3
            Get
                If mobjSNMPV3Helper Is Nothing Then mobjSNMPV3Helper = New SNMPV3(Device)
                Return mobjSNMPV3Helper
            End Get
        End Property

        ''' <summary>
        ''' Will determine the version to use (SNMPV1 vs SNMPV3) to get at the value for the OID.
        ''' </summary>
        ''' <param name="OID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function [Get](OID As String) As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            Dim objValues As New Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            If Device.SNMPV3Enabled Then
                ' If either check is not True, the request goes over SNMPv1 and SNMPV3Enabled is
                ' cleared on the shared Device, so later calls skip SNMPv3 without asking again.
                ' This branch never checks IsSimulator.
                If SNMPV3Helper.IsEnabled = SNMPV3.TriState.True AndAlso SNMPV3Helper.IsAuthenticated = SNMPV3.TriState.True Then
                    objValues = GetSNMPV3Results(OID, SNMPCommand.Get)
                Else
                    objValues = GetSNMPV1Results(OID, SNMPCommand.Get)
                    Device.SNMPV3Enabled = False
                End If
            Else
                If Device.IsSimulator Then
                    objValues = GetSNMPSimulatorResults(OID, SNMPCommand.Get)
                Else
                    objValues = GetSNMPV1Results(OID, SNMPCommand.Get)
                End If
            End If
            ' For example, results {a: Integer32, b: NoSuchInstance} come back as {a} only.
            Return FilterResults(objValues)
        End Function

        ''' <summary>
        ''' Used to determine the correct results expected from a get tagged SNMP attempt.
        ''' </summary>
        ''' <param name="Values">Dictionary of values to filter against.</param>
        ''' <returns>Filtered dictionary when no bad values are present.</returns>
        ''' <remarks></remarks>
        Public Function FilterResults(Values As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)) As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            Dim objDictionary As New Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            ' A Nothing input returns Nothing rather than an empty dictionary, so callers of Get
            ' must handle both.
            If Values Is Nothing Then Return Nothing
            For Each objItem As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In Values
                ' Entries the agent answered with NoSuchInstance or NoSuchObject are dropped;
                ' every other value, errors included, is copied as is.
                If TypeOf objItem.Value Is SnmpSharpNet.NoSuchInstance OrElse TypeOf objItem.Value Is SnmpSharpNet.NoSuchObject Then Continue For
                objDictionary.Add(objItem.Key, objItem.Value)
            Next
            Return objDictionary
        End Function

        ''' <summary>
        ''' Will determine the version to use (SNMPV1 vs SNMPV3) to get at the next value for the OID.
        ''' </summary>
        ''' <param name="OID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetNext(OID As String) As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            Dim objValues As New Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            If Device.SNMPV3Enabled Then
                If SNMPV3Helper.IsEnabled = SNMPV3.TriState.True AndAlso SNMPV3Helper.IsAuthenticated = SNMPV3.TriState.True Then
                    objValues = GetSNMPV3Results(OID, SNMPCommand.GetNext)
                Else
                    objValues = GetSNMPV1Results(OID, SNMPCommand.GetNext)
                    ' Same fallback as Get: SNMPV3Enabled is cleared, so later calls go straight
                    ' to SNMPv1.
                    Device.SNMPV3Enabled = False
                End If
            Else
                If Device.IsSimulator Then
                    objValues = GetSNMPSimulatorResults(OID, SNMPCommand.GetNext)
                Else
                    objValues = GetSNMPV1Results(OID, SNMPCommand.GetNext)
                End If
            End If
            ' Returned unfiltered, so NoSuchInstance and NoSuchObject entries can reach the
            ' caller.
            Return objValues
        End Function

        ''' <summary>
        ''' Will determine the version to use (SNMPV1 vs SNMPV3) to get at the list for the OID.
        ''' </summary>
        ''' <param name="OID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function List(OID As String) As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            Dim objValues As New Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            If Device.SNMPV3Enabled Then
                If SNMPV3Helper.IsEnabled = SNMPV3.TriState.True AndAlso SNMPV3Helper.IsAuthenticated = SNMPV3.TriState.True Then
                    objValues = GetSNMPV3Results(OID, SNMPCommand.List)
                Else
                    ' Unlike Get and GetNext, this fallback leaves SNMPV3Enabled set, so the next
                    ' call checks SNMPv3 again.
                    objValues = GetSNMPV1Results(OID, SNMPCommand.List)
                End If
            Else
                If Device.IsSimulator Then
                    objValues = GetSNMPSimulatorResults(OID, SNMPCommand.List)
                Else
                    objValues = GetSNMPV1Results(OID, SNMPCommand.List)
                End If
            End If
            Return objValues
        End Function

        ''' <summary>
        ''' Will see if the device passes as enabled for an snmpv3 request.
        ''' </summary>
        ''' <param name="Device"></param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Shared Function AuthenticateSNMPV3(Device As MfpDevice) As Boolean
            ' Builds a one-off helper that is not cached and checks only IsAuthenticated, not
            ' IsEnabled; any TriState other than True gives False.
            Dim objSNMPV3Helper As New SNMPV3(Device)
            Return objSNMPV3Helper.IsAuthenticated = SNMPV3.TriState.True
        End Function

        Private Function GetSNMPV3Results(OID As String, SNMPCommand As SNMPCommand) As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            ' Copied on every call, so changes to Retry or Timeout made after the helper was
            ' created still apply.
            SNMPV3Helper.Retry = Retry
            SNMPV3Helper.Timeout = Timeout
            Select Case SNMPCommand
                Case RenlaNia.MICASAgent.Lib.SNMP.SNMPWrapper.SNMPCommand.Get
                    Return SNMPV3Helper.Get(OID)
                Case RenlaNia.MICASAgent.Lib.SNMP.SNMPWrapper.SNMPCommand.GetNext
                    Return SNMPV3Helper.GetNext(OID)
                Case Else
                    Return SNMPV3Helper.List(OID)
            End Select
        End Function

        Private Function GetSNMPV1Results(OID As String, SNMPCommand As SNMPCommand) As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            Dim objSNMPV1Helper As SNMPV1
            Dim objMfpHelper As MfpHelperSettings

            ' The settings store is read on every SNMPv1 request because DealershipID selects the
            ' community through Device.SNMPCommunity.
            Dim objSqlCeProvider As New SqlCeProvider
            objMfpHelper = objSqlCeProvider.GetMfpHelperSettings
            objSqlCeProvider.Dispose()
            objSqlCeProvider = Nothing


            ' A fresh helper per request, so no SNMPv1 state carries over between calls.
            objSNMPV1Helper = New SNMPV1(Device)
            objSNMPV1Helper.SuppressExceptions = SuppressExceptions
            objSNMPV1Helper.Community = Device.SNMPCommunity(objMfpHelper.DealershipID)
            objSNMPV1Helper.Timeout = Timeout
            objSNMPV1Helper.Retry = Retry
            Select Case SNMPCommand
                Case RenlaNia.MICASAgent.Lib.SNMP.SNMPWrapper.SNMPCommand.Get
                    Return objSNMPV1Helper.Get(OID)
                Case RenlaNia.MICASAgent.Lib.SNMP.SNMPWrapper.SNMPCommand.GetNext
                    Return objSNMPV1Helper.GetNext(OID)
                Case Else
                    Return objSNMPV1Helper.List(OID)
            End Select
        End Function

        Private Function GetSNMPSimulatorResults(OID As String, SNMPCommand As SNMPCommand) As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
            ' The simulator is given only the device; Timeout, Retry and SuppressExceptions have
            ' no effect on this path.
            Dim objSNMPSimulator As New Data.SNMPSimulator(Device)
            Select Case SNMPCommand
                Case RenlaNia.MICASAgent.Lib.SNMP.SNMPWrapper.SNMPCommand.Get
                    Return objSNMPSimulator.Get(OID)
                Case RenlaNia.MICASAgent.Lib.SNMP.SNMPWrapper.SNMPCommand.GetNext
                    Return objSNMPSimulator.GetNext(OID)
                Case Else
                    Return objSNMPSimulator.List(OID)
            End Select
        End Function

    End Class


End Namespace
