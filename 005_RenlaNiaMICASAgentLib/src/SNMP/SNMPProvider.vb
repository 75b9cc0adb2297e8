' Reads printer status from one device over SNMP and turns raw Printer MIB table rows into model
' objects: non-toner supply levels, toner levels, alerts with sub-unit names, and job counters,
' plus a separate telemetry read for a display board. One SNMPWrapper is built on first use from
' the device given to the constructor. The supply, colorant and alert subtrees are each walked
' once and kept in fields, so every later list call on the same instance reads that same snapshot.
' The public list methods pick row indexes out of a cached table and read the sibling columns for
' each index through SNMPHelper. They then pass the raw strings to private mappers that turn
' numeric codes into model enums. Rows that cannot be mapped are dropped, skipped or logged,
' except where a Convert or Integer.Parse call is left to throw out of the method.
Imports SnmpSharpNet

Namespace SNMP
    Public Class SNMPProvider

#Region "Variables"


        ''' <summary>
        ''' Supplied Results from SNMPWrapper().List("1.3.6.1.2.1.43.11.1")
        ''' </summary>
        ''' <remarks></remarks>
        Dim mobjSupplyResult As Dictionary(Of Oid, AsnType)

        ''' <summary>
        ''' Colorant Results from SNMPWrapper().List("1.3.6.1.2.1.43.12.1")
        ''' </summary>
        ''' <remarks></remarks>
        Dim mobjColorResult As Dictionary(Of Oid, AsnType)

        ''' <summary>
        ''' Alert Results from SNMPWrapper().List("1.3.6.1.2.1.43.18.1")
        ''' </summary>
        ''' <remarks></remarks>
        Dim mobjAlertResult As Dictionary(Of Oid, AsnType)

        ''' <summary>
        ''' Wrapper around SNMP library
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjSNMPWrapper As SNMPWrapper

        ''' <summary>
        ''' The device to be used for SNMP communication
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjDevice As Data.MfpDevice

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Leaves the device unset, so the wrapper is later built with Nothing as its device. The
        ''' Canon check in GetColorType reads Device members, so reaching that branch needs an
        ''' instance made with the other constructor.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' The device is only stored here; nothing is contacted until a property or list method
        ''' first touches SNMPWrapper.
        ''' </summary>
        Public Sub New(Device As Data.MfpDevice)
            mobjDevice = Device
        End Sub

#End Region


#Region "Properties"

        ''' <summary>
        ''' SNMP Communication
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SNMPWrapper() As SNMPWrapper
            Get
                ' The wrapper is built on the first read and reused afterwards. Every table walk
                ' and Get in this class goes through this one wrapper, tied to the device that the
                ' constructor stored.
                If mobjSNMPWrapper Is Nothing Then
                    mobjSNMPWrapper = New SNMPWrapper(Device)
                    ' SuppressExceptions is set once, before the wrapper is first handed out, so
                    ' every caller in this class runs with the same setting.
                    mobjSNMPWrapper.SuppressExceptions = False
                End If
                Return mobjSNMPWrapper
            End Get
        End Property

        Public ReadOnly Property SuppliesResults As Dictionary(Of Oid, AsnType)
            Get
                ' The supplies subtree is walked on the first read only. ListMarkerSuppliesLevels,
                ' GetMarkerSupplyLevel and ListTonerLevels all share this one result, and nothing
                ' resets the field, so a fresh reading needs a new provider instance.
                If mobjSupplyResult Is Nothing Then
                    mobjSupplyResult = SNMPWrapper.List("1.3.6.1.2.1.43.11.1")
                End If
                Return mobjSupplyResult
            End Get
        End Property

        Private ReadOnly Property ColorantResults As Dictionary(Of Oid, AsnType)
            Get
                ' Colorant names for every supply and toner come from this single cached walk;
                ' GetColorType reads it once per lookup.
                If mobjColorResult Is Nothing Then
                    mobjColorResult = SNMPWrapper.List("1.3.6.1.2.1.43.12.1")
                End If
                Return mobjColorResult
            End Get
        End Property

        ''' <summary>
        ''' A collection of Alert results
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property AlertResults As Dictionary(Of Oid, AsnType)
            Get
                ' ListAlerts reads this cached alert table for every column of every alert row, so
                ' all alerts come from one walk.
                If mobjAlertResult Is Nothing Then
                    mobjAlertResult = SNMPWrapper.List("1.3.6.1.2.1.43.18.1")
                End If
                Return mobjAlertResult
            End Get
        End Property

        ''' <summary>
        ''' This is a read-only view of the constructor's device and stays Nothing after the
        ''' parameterless constructor.
        ''' </summary>
        Private ReadOnly Property Device As Data.MfpDevice
            Get
                Return mobjDevice
            End Get
        End Property

#End Region

#Region "Functions"

        ''' <summary>
        ''' Returns the Class Type of the value
        ''' </summary>
        ''' <param name="ClassType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetClassType(ClassType As String) As Models.SNMPSupplyLevel.ClassTypes
            Dim objSupplyClassType As Models.SNMPSupplyLevel.ClassTypes

            ' Convert.ToInt32 throws FormatException on non-numeric text. Callers only reach this
            ' after GetMarkerSupplyLevel accepted the row, and that requires class "3" or "4", so
            ' in practice only these two cases arrive.
            Select Case Convert.ToInt32(ClassType)
                Case 3
                    objSupplyClassType = Models.SNMPSupplyLevel.ClassTypes.Container

                Case 4
                    objSupplyClassType = Models.SNMPSupplyLevel.ClassTypes.Receptacle

            End Select

            Return objSupplyClassType
        End Function

        ''' <summary>
        ''' Returns the SupplyType
        ''' </summary>
        ''' <param name="SupplyType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSupplyType(SupplyType As String) As Models.SNMPSupplyLevel.SupplyTypes
            Dim objEnum As SNMPReference.Enumeration.MarkerSupplies.SupplyTypes
            ' Enum.TryParse accepts either a member name or any numeric string. So a number with
            ' no matching SupplyTypes member still passes here and lands in Case Else, while text
            ' that is neither a name nor a number throws from the Else branch. Both
            ' ArgumentExceptions are what ListMarkerSuppliesLevels catches to skip the row.
            If [Enum].TryParse(SupplyType, objEnum) Then
                ' The same string is parsed again to drive the Select. Each named case maps one
                ' reference enum member to the model enum member of the same name.
                Select Case CType([Enum].Parse(GetType(SNMPReference.Enumeration.MarkerSupplies.SupplyTypes), SupplyType), SNMPReference.Enumeration.MarkerSupplies.SupplyTypes)
                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.Toner
                        Return Models.SNMPSupplyLevel.SupplyTypes.Toner

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.WasteToner
                        Return Models.SNMPSupplyLevel.SupplyTypes.WasteToner

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.OPC
                        Return Models.SNMPSupplyLevel.SupplyTypes.OPC

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.Developer
                        Return Models.SNMPSupplyLevel.SupplyTypes.Developer

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.Fuser
                        Return Models.SNMPSupplyLevel.SupplyTypes.Fuser

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.TransferUnit
                        Return Models.SNMPSupplyLevel.SupplyTypes.TransferUnit

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.TonerCartridge
                        Return Models.SNMPSupplyLevel.SupplyTypes.TonerCartridge

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.FuserOiler
                        Return Models.SNMPSupplyLevel.SupplyTypes.FuserOiler

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.Staple
                        Return Models.SNMPSupplyLevel.SupplyTypes.Staple

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.Inserts
                        Return Models.SNMPSupplyLevel.SupplyTypes.Inserts

                    Case SNMPReference.Enumeration.MarkerSupplies.SupplyTypes.Covers
                        Return Models.SNMPSupplyLevel.SupplyTypes.Covers
                    Case Else
                        ' A value that parsed but has no case here, such as a number for an
                        ' unnamed member, ends in this exception.
                        Throw New ArgumentException
                End Select
            Else
                Throw New ArgumentException
            End If
        End Function

        ''' <summary>
        ''' Returns the Alert SNMP value for the provided Index value
        ''' </summary>
        ''' <param name="IndexValue">HPQ Index</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetMarkerSupplyLevel(IndexValue As String) As Integer
            'Load Nodes
            Dim strClassType As String = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.4", IndexValue, True)
            ' Four sibling columns of the same supplies row are read, all keyed by IndexValue:
            ' class (column 4), level (9), unit (7) and maximum capacity (8). The result is either
            ' the level to report, or -3 passed through as a flag, or -1 when the row gives no
            ' usable reading.
            Dim strLevel As String = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.9", IndexValue, True)
            Dim strSupplyUnit As String = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.7", IndexValue, True)
            Dim strMaxCapacity As String = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.8", IndexValue, True)
            Dim intSupplyUnit As Integer
            Dim intMaxCapacity As Integer
            ' An empty unit column becomes 2, which lands in the -1 branch below, so a supply with
            ' no unit reports no level.
            If Not strSupplyUnit = String.Empty Then
                intSupplyUnit = Convert.ToInt32(strSupplyUnit)
            Else
                intSupplyUnit = 2
            End If
            ' An empty capacity leaves intMaxCapacity at its default of 0, which later selects the
            ' raw-level branch instead of the percentage formula.
            If Not strMaxCapacity = String.Empty Then
                intMaxCapacity = Convert.ToInt32(strMaxCapacity)
            End If
            ' If either the class or the level text is empty, -1 is returned straight away, before
            ' any conversion of the level text.
            If Not strClassType = String.Empty AndAlso Not strLevel = String.Empty Then
                ' Only class 3 and class 4 rows produce a level; these are the same codes
                ' GetClassType maps. Any other class returns -1.
                If strClassType = "3" OrElse strClassType = "4" Then
                    ' Convert.ToInt32 throws FormatException on non-numeric level text. Nothing in
                    ' this method catches it, so the exception leaves the listing that called it.
                    Dim intSupplyValue = Convert.ToInt32(strLevel)
                    If intSupplyValue = -3 Then
                        'Minus three means that the test is true.
                        Return intSupplyValue
                    ElseIf intSupplyValue >= 0 Then
                        ' Added support for percentage based supplies
                        If intSupplyUnit = 19 Then
                            ' Unit 19 rows are returned unchanged, since their level is already
                            ' treated as a percentage.
                            Return intSupplyValue
                        ElseIf intSupplyUnit > 2 Then
                            ' Else TotalCapacity is defined via the HostID implementation
                            ' then use the PHOENIX formula to find the percentage
                            If intMaxCapacity > 0 Then
                                ' Worked example: a level of 30 with a capacity of 120 gives 30 /
                                ' 120 * 100 = 25. The division is floating point and the Return
                                ' converts to Integer with Visual Basic rounding, so a level of 1
                                ' with a capacity of 3 gives 33.33 and returns 33.
                                Return intSupplyValue / intMaxCapacity * 100
                            Else
                                ' With no positive capacity the raw level is returned as is, so
                                ' the figure is in the supply's own units, not a percentage.
                                Return intSupplyValue
                            End If
                        Else
                            ' Units of 1, 2 and any lower code give -1, and callers drop that row.
                            Return -1
                        End If
                    Else
                        ' Negative levels other than -3 are reported as -1, the same value used
                        ' for no reading.
                        Return -1
                    End If
                Else
                    Return -1
                End If
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' ListTonerLevels calls this overload, so a toner whose colour cannot be read is reported
        ''' as Black rather than NotApplicable.
        ''' </summary>
        Public Function GetColorType(ColorantIndex As String) As Models.TonerLevel.TonerTypes
            Return GetColorType(ColorantIndex, True)
        End Function

        ''' <summary>
        ''' Returns the Color of the Toner
        ''' </summary>
        ''' <param name="ColorantIndex"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetColorType(ColorantIndex As String, DefaultToBlack As Boolean) As Models.TonerLevel.TonerTypes
            ' ColorantIndex comes from the colorant column of the supplies table. The colorant
            ' table is keyed by a leading 1 and then that index, so index 2 is looked up as ".1.2"
            ' under column 4, which holds the colour name text.
            Dim strColorant As String = SNMPHelper.GetResultValueByOID(ColorantResults, "1.3.6.1.2.1.43.12.1.1.4", ".1." & ColorantIndex, True)
            ' Added support for Canon iPR (i70/i80/i90)
            If String.IsNullOrEmpty(strColorant) AndAlso ColorantIndex = "0" AndAlso Not String.IsNullOrEmpty(Device.Manufacturer) AndAlso Device.Manufacturer = "Canon" AndAlso Not String.IsNullOrEmpty(Device.ModelName) AndAlso Device.ModelName.ToLower.IndexOf("ipr") >= 0 Then
                ColorantIndex = "2" ' morphing iPR i0 into i2 for compatibility
                strColorant = SNMPHelper.GetResultValueByOID(ColorantResults, "1.3.6.1.2.1.43.12.1.1.4", ".1." & ColorantIndex, True)
            End If
            ' Exact names are matched first, after lower-casing. Anything else falls to substring
            ' matching, so a decorated name such as "Black Toner" still maps to Black.
            Select Case strColorant.ToLower
                Case "cyan" : Return Models.TonerLevel.TonerTypes.Cyan
                Case "magenta" : Return Models.TonerLevel.TonerTypes.Magenta
                Case "yellow" : Return Models.TonerLevel.TonerTypes.Yellow
                Case "black" : Return Models.TonerLevel.TonerTypes.Black

                    ' RUSSIAN/POLISH SUPPORT
                Case Else
                    ' The colour words are tested in order: cyan first, then magenta, yellow and
                    ' black. That order only matters if a name contains several of them. The
                    ' misspelling "magneta" is also accepted as magenta.
                    If strColorant.ToLower.Contains("cyan") Then
                        Return Models.TonerLevel.TonerTypes.Cyan
                    ElseIf strColorant.ToLower.Contains("magenta") OrElse strColorant.ToLower.Contains("magneta") Then
                        Return Models.TonerLevel.TonerTypes.Magenta
                    ElseIf strColorant.ToLower.Contains("yellow") Then
                        Return Models.TonerLevel.TonerTypes.Yellow
                    ElseIf strColorant.ToLower.Contains("black") Then
                        Return Models.TonerLevel.TonerTypes.Black
                    Else
                        ' When no colour word is found, the result depends on the caller. The
                        ' public overload gives Black. ListMarkerSuppliesLevels passes False and
                        ' gets NotApplicable for non-toner supplies such as a fuser or staples.
                        If DefaultToBlack Then
                            Return Models.TonerLevel.TonerTypes.Black
                        Else
                            Return Models.TonerLevel.TonerTypes.NotApplicable
                        End If
                    End If

            End Select
        End Function

        ''' <summary>
        ''' Returns the value from Host
        ''' </summary>
        ''' <param name="SubUnitTypeIndex">GroupTypeIndex value</param>
        ''' <param name="GroupIndex">GroupIndex Value</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSubUnitName(SubUnitTypeIndex As Models.SNMPAlert.SubUnitTypes, GroupIndex As String, Location As String) As String
            ' Every call walks a fresh subtree for the chosen sub-unit table instead of using the
            ' cached fields, so each alert that needs a name costs one more walk.
            Dim strDescription As String = ""

            ' The Host Resources storage and device tables are looked up by "." plus the group
            ' index alone. The printer tables below are keyed by a leading 1 and then the index,
            ' hence their ".1." prefix.
            Select Case SubUnitTypeIndex
                Case Models.SNMPAlert.SubUnitTypes.HostResourcesMIBStorageTable
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.25.2.3")
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.25.2.3.1.3", "." & GroupIndex, True)

                Case Models.SNMPAlert.SubUnitTypes.HostResourcesMIBDeviceTable
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.25.3.2")
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.25.3.2.1.3", "." & GroupIndex, True)

                ' General printer and console display buffer sub-units get the fixed text "Not
                ' Applicable"; for the console buffer, ListAlerts reads the displayed text itself.
                Case Models.SNMPAlert.SubUnitTypes.GeneralPrinter
                    strDescription = "Not Applicable"

                Case Models.SNMPAlert.SubUnitTypes.Cover
                    'SubTable of Group Type SubUnitType
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.6.1")
                    'Search for the description value here
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.6.1.1.2", ".1." & GroupIndex, True)

                Case Models.SNMPAlert.SubUnitTypes.Input
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.8.2")
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.8.2.1.18", ".1." & GroupIndex, True)

                Case Models.SNMPAlert.SubUnitTypes.Output
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.9.2")
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.9.2.1.12", ".1." & GroupIndex, True)

                Case Models.SNMPAlert.SubUnitTypes.Marker
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.10.2")
                    ' Marker and channel rows hold a numeric type code rather than text, so the
                    ' code is turned into the description of the matching reference enum member.
                    ' Convert.ToInt32 throws FormatException when the looked-up text is not a
                    ' number; ListAlerts catches that and skips the alert.
                    Dim strMarkType As String = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.10.2.1.2", ".1." & GroupIndex, True, 1)
                    strDescription = GetEnumDescription(Convert.ToInt32(strMarkType), GetType(SNMPReference.Enumeration.Marker.MarkTechs))

                Case Models.SNMPAlert.SubUnitTypes.MarkerSupplies
                    ' Supplies and colorant names are walked again here rather than read from
                    ' SuppliesResults and ColorantResults.
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.11.1")
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.11.1.1.6", ".1." & GroupIndex, True)

                Case Models.SNMPAlert.SubUnitTypes.MarkerColorant
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.12.1")
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.12.1.1.4", ".1." & GroupIndex, True)

                Case Models.SNMPAlert.SubUnitTypes.MediaPath
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.13.4")
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.13.4.1.10", ".1." & GroupIndex, True)

                Case Models.SNMPAlert.SubUnitTypes.Channel
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.14.1")
                    Dim strChannelType As String = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.14.1.1.2", ".1." & GroupIndex, True, 1)
                    strDescription = GetEnumDescription(Convert.ToInt32(strChannelType), GetType(SNMPReference.Enumeration.Channel.ChannelTypes))

                Case Models.SNMPAlert.SubUnitTypes.Interpreter
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.15.1")
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.15.1.1.5", ".1." & GroupIndex, True)

                Case Models.SNMPAlert.SubUnitTypes.ConsoleDisplayBuffer
                    strDescription = "Not Applicable"

                Case Models.SNMPAlert.SubUnitTypes.ConsoleLights
                    Dim objNodes As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.17.6")
                    strDescription = SNMPHelper.GetResultValueByOID(objNodes, "1.3.6.1.2.1.43.17.6.1.5", ".1." & GroupIndex, True)

                ' Sub-unit types with no table here, such as Localization, Alert, the Fin types
                ' and Other, return an empty name.
                Case Else
                    Return ""
            End Select
            Return strDescription
        End Function

        ''' <summary>
        ''' Returns the SubUnitType Value.
        ''' </summary>
        ''' <param name="SubUnitType">The SubUnitTypeIndex value</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSubUnitType(SubUnitType As String) As Models.SNMPAlert.SubUnitTypes
            Dim intType As Integer
            ' Text that is not an integer, and any integer not listed, both yield Other, so this
            ' mapping never throws.
            If Integer.TryParse(SubUnitType, intType) Then
                Select Case intType
                    Case 3 : Return Models.SNMPAlert.SubUnitTypes.HostResourcesMIBStorageTable
                    Case 4 : Return Models.SNMPAlert.SubUnitTypes.HostResourcesMIBDeviceTable
                    Case 5 : Return Models.SNMPAlert.SubUnitTypes.GeneralPrinter
                    Case 6 : Return Models.SNMPAlert.SubUnitTypes.Cover
                    Case 7 : Return Models.SNMPAlert.SubUnitTypes.Localization
                    Case 8 : Return Models.SNMPAlert.SubUnitTypes.Input
                    Case 9 : Return Models.SNMPAlert.SubUnitTypes.Output
                    Case 10 : Return Models.SNMPAlert.SubUnitTypes.Marker
                    Case 11 : Return Models.SNMPAlert.SubUnitTypes.MarkerSupplies
                    Case 12 : Return Models.SNMPAlert.SubUnitTypes.MarkerColorant
                    Case 13 : Return Models.SNMPAlert.SubUnitTypes.MediaPath
                    Case 14 : Return Models.SNMPAlert.SubUnitTypes.Channel
                    Case 15 : Return Models.SNMPAlert.SubUnitTypes.Interpreter
                    Case 16 : Return Models.SNMPAlert.SubUnitTypes.ConsoleDisplayBuffer
                    Case 17 : Return Models.SNMPAlert.SubUnitTypes.ConsoleLights
                    Case 18 : Return Models.SNMPAlert.SubUnitTypes.Alert
                    Case 30 : Return Models.SNMPAlert.SubUnitTypes.FinDevice
                    Case 31 : Return Models.SNMPAlert.SubUnitTypes.FinSupply
                    Case 32 : Return Models.SNMPAlert.SubUnitTypes.FinSupplyMediaInput
                    Case 33 : Return Models.SNMPAlert.SubUnitTypes.FinAttribute
                    Case Else : Return Models.SNMPAlert.SubUnitTypes.Other
                End Select
            End If
            Return Models.SNMPAlert.SubUnitTypes.Other
        End Function

        ''' <summary>
        ''' Returns the severity level for the provided value
        ''' </summary>
        ''' <param name="SeverityLevel">The value for the Severity Level</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSeverityLevelType(SeverityLevel As String) As Models.SNMPAlert.SeverityLevels
            Dim intSeverityLevel As Integer
            ' Non-numeric text gives Other; the listed integer codes map one to one onto the model
            ' severity levels.
            If Integer.TryParse(SeverityLevel, intSeverityLevel) Then
                Select Case intSeverityLevel
                    Case 1 : Return Models.SNMPAlert.SeverityLevels.Other
                    Case 3 : Return Models.SNMPAlert.SeverityLevels.Critical
                    Case 4 : Return Models.SNMPAlert.SeverityLevels.Warning
                    Case 5 : Return Models.SNMPAlert.SeverityLevels.WarningBinaryChangeEvents
                End Select
            Else
                Return Models.SNMPAlert.SeverityLevels.Other
            End If
        End Function

        ''' <summary>
        ''' Returns the Type of AlertCode with the matching value
        ''' </summary>
        ''' <param name="AlertCode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetAlertCode(AlertCode As String) As Models.SNMPAlert.AlertCodes
            Dim intAlertCode As Integer
            ' The codes fall into blocks: 1 to 38 for general states, then the 500, 800, 900,
            ' 1000, 1100, 1300, 1500 and 1800 ranges for power, input, output, marker, marker
            ' supplies, media path, interpreter and alert events. Non-numeric text gives Other.
            If Integer.TryParse(AlertCode, intAlertCode) Then
                Select Case intAlertCode
                    Case 1 : Return Models.SNMPAlert.AlertCodes.Other
                    Case 2 : Return Models.SNMPAlert.AlertCodes.Unknown
                    Case 3 : Return Models.SNMPAlert.AlertCodes.CoverOpen
                    Case 4 : Return Models.SNMPAlert.AlertCodes.CoverClosed
                    Case 5 : Return Models.SNMPAlert.AlertCodes.InterlockOpen
                    Case 6 : Return Models.SNMPAlert.AlertCodes.InterlockClosed
                    Case 7 : Return Models.SNMPAlert.AlertCodes.ConfigurationChange
                    Case 8 : Return Models.SNMPAlert.AlertCodes.Jam
                    Case 9 : Return Models.SNMPAlert.AlertCodes.SubunitMissing
                    Case 10 : Return Models.SNMPAlert.AlertCodes.SubunitLifeAlmostOver
                    Case 11 : Return Models.SNMPAlert.AlertCodes.SubunitLifeOver
                    Case 12 : Return Models.SNMPAlert.AlertCodes.SubunitAlmostEmpty
                    Case 13 : Return Models.SNMPAlert.AlertCodes.SubunitEmpty
                    Case 14 : Return Models.SNMPAlert.AlertCodes.SubunitAlmostFull
                    Case 15 : Return Models.SNMPAlert.AlertCodes.SubunitFull
                    Case 16 : Return Models.SNMPAlert.AlertCodes.SubunitNearLimit
                    Case 17 : Return Models.SNMPAlert.AlertCodes.SubunitAtLimit
                    Case 18 : Return Models.SNMPAlert.AlertCodes.SubunitOpened
                    Case 19 : Return Models.SNMPAlert.AlertCodes.SubunitClosed
                    Case 20 : Return Models.SNMPAlert.AlertCodes.SubunitTurnedOn
                    Case 21 : Return Models.SNMPAlert.AlertCodes.SubunitTurnedOff
                    Case 22 : Return Models.SNMPAlert.AlertCodes.SubunitOffline
                    Case 23 : Return Models.SNMPAlert.AlertCodes.SubunitPowerSaver
                    Case 24 : Return Models.SNMPAlert.AlertCodes.SubunitWarmingUp
                    Case 25 : Return Models.SNMPAlert.AlertCodes.SubunitAdded
                    Case 26 : Return Models.SNMPAlert.AlertCodes.SubunitRemoved
                    Case 27 : Return Models.SNMPAlert.AlertCodes.SubunitResourceAdded
                    Case 28 : Return Models.SNMPAlert.AlertCodes.SubunitResourceRemoved
                    Case 29 : Return Models.SNMPAlert.AlertCodes.SubunitRecoverableFailure
                    Case 30 : Return Models.SNMPAlert.AlertCodes.SubunitUnrecoverableFailure
                    Case 31 : Return Models.SNMPAlert.AlertCodes.SubunitRecoverableStorageError
                    Case 32 : Return Models.SNMPAlert.AlertCodes.SubunitUnrecoverableStorageError
                    Case 33 : Return Models.SNMPAlert.AlertCodes.SubunitMotorFailure
                    Case 34 : Return Models.SNMPAlert.AlertCodes.SubunitMemoryExhausted
                    Case 35 : Return Models.SNMPAlert.AlertCodes.SubunitUnderTemperature
                    Case 36 : Return Models.SNMPAlert.AlertCodes.SubunitOverTemperature
                    Case 37 : Return Models.SNMPAlert.AlertCodes.SubunitTimingFailure
                    Case 38 : Return Models.SNMPAlert.AlertCodes.SubunitThermistorFailure
                    Case 503 : Return Models.SNMPAlert.AlertCodes.PowerUp
                    Case 504 : Return Models.SNMPAlert.AlertCodes.PowerDown
                    Case 505 : Return Models.SNMPAlert.AlertCodes.PrinterNMSReset
                    Case 506 : Return Models.SNMPAlert.AlertCodes.PrinterManualReset
                    Case 507 : Return Models.SNMPAlert.AlertCodes.PrinterReadyToPrint
                    Case 801 : Return Models.SNMPAlert.AlertCodes.InputMediaTrayMissing
                    Case 802 : Return Models.SNMPAlert.AlertCodes.InputMediaSizeChange
                    Case 803 : Return Models.SNMPAlert.AlertCodes.InputMediaWeightChange
                    Case 804 : Return Models.SNMPAlert.AlertCodes.InputMediaTypeChange
                    Case 805 : Return Models.SNMPAlert.AlertCodes.InputMediaColorChange
                    Case 806 : Return Models.SNMPAlert.AlertCodes.InputMediaFormPartsChange
                    Case 807 : Return Models.SNMPAlert.AlertCodes.InputMediaSupplyLow
                    Case 808 : Return Models.SNMPAlert.AlertCodes.InputMediaSupplyEmpty
                    Case 809 : Return Models.SNMPAlert.AlertCodes.InputMediaChangeRequest
                    Case 810 : Return Models.SNMPAlert.AlertCodes.InputManualInputRequest
                    Case 811 : Return Models.SNMPAlert.AlertCodes.InputTrayPositionFailure
                    Case 812 : Return Models.SNMPAlert.AlertCodes.InputTrayElevationFailure
                    Case 813 : Return Models.SNMPAlert.AlertCodes.InputCannotFeedSizeSelected
                    Case 901 : Return Models.SNMPAlert.AlertCodes.OutputMediaTrayMissing
                    Case 902 : Return Models.SNMPAlert.AlertCodes.OutputMediaTrayAlmostFull
                    Case 903 : Return Models.SNMPAlert.AlertCodes.OutputMediaTrayFull
                    Case 904 : Return Models.SNMPAlert.AlertCodes.OutputMailboxSelectFailure
                    Case 1001 : Return Models.SNMPAlert.AlertCodes.MarkerFuserUnderTemperature
                    Case 1002 : Return Models.SNMPAlert.AlertCodes.MarkerFuserOverTemperature
                    Case 1003 : Return Models.SNMPAlert.AlertCodes.MarkerFuserTimingFailure
                    Case 1004 : Return Models.SNMPAlert.AlertCodes.MarkerFuserThermistorFailure
                    Case 1005 : Return Models.SNMPAlert.AlertCodes.MarkerAdjustingPrintQuality
                    Case 1101 : Return Models.SNMPAlert.AlertCodes.MarkerTonerEmpty
                    Case 1102 : Return Models.SNMPAlert.AlertCodes.MarkerInkEmpty
                    Case 1103 : Return Models.SNMPAlert.AlertCodes.MarkerPrintRibbonEmpty
                    Case 1104 : Return Models.SNMPAlert.AlertCodes.MarkerTonerAlmostEmpty
                    Case 1105 : Return Models.SNMPAlert.AlertCodes.MarkerInkAlmostEmpty
                    Case 1106 : Return Models.SNMPAlert.AlertCodes.MarkerPrintRibbonAlmostEmpty
                    Case 1107 : Return Models.SNMPAlert.AlertCodes.MarkerWasteTonerReceptacleAlmostFull
                    Case 1108 : Return Models.SNMPAlert.AlertCodes.MarkerWasteInkReceptacleAlmostFull
                    Case 1109 : Return Models.SNMPAlert.AlertCodes.MarkerWasteTonerReceptacleFull
                    Case 1110 : Return Models.SNMPAlert.AlertCodes.MarkerWasteInkReceptacleFull
                    Case 1111 : Return Models.SNMPAlert.AlertCodes.MarkerOpcLifeAlmostOver
                    Case 1112 : Return Models.SNMPAlert.AlertCodes.MarkerOpcLifeOver
                    Case 1113 : Return Models.SNMPAlert.AlertCodes.MarkerDeveloperAlmostEmpty
                    Case 1114 : Return Models.SNMPAlert.AlertCodes.MarkerDeveloperEmpty
                    Case 1115 : Return Models.SNMPAlert.AlertCodes.MarkerTonerCartridgeMissing
                    Case 1301 : Return Models.SNMPAlert.AlertCodes.MediaPathMediaTrayMissing
                    Case 1302 : Return Models.SNMPAlert.AlertCodes.MediaPathMediaTrayAlmostFull
                    Case 1303 : Return Models.SNMPAlert.AlertCodes.MediaPathMediaTrayFull
                    Case 1304 : Return Models.SNMPAlert.AlertCodes.MediaPathCannotDuplexMediaSelected
                    Case 1501 : Return Models.SNMPAlert.AlertCodes.InterpreterMemoryIncrease
                    Case 1502 : Return Models.SNMPAlert.AlertCodes.InterpreterMemoryDecrease
                    Case 1503 : Return Models.SNMPAlert.AlertCodes.InterpreterCartridgeAdded
                    Case 1504 : Return Models.SNMPAlert.AlertCodes.InterpreterCartridgeDeleted
                    Case 1505 : Return Models.SNMPAlert.AlertCodes.InterpreterResourceAdded
                    Case 1506 : Return Models.SNMPAlert.AlertCodes.InterpreterResourceDeleted
                    Case 1507 : Return Models.SNMPAlert.AlertCodes.InterpreterResourceUnavailable
                    Case 1509 : Return Models.SNMPAlert.AlertCodes.InterpreterComplexPageEncountered
                    Case 1801 : Return Models.SNMPAlert.AlertCodes.AlertRemovalOfBinaryChangeEntry
                End Select
            Else
                Return Models.SNMPAlert.AlertCodes.Other
            End If
        End Function

        ''' <summary>
        ''' Returns the description for the value from the type
        ''' </summary>
        ''' <param name="value">Value of the enum with a description</param>
        ''' <param name="Type">Type of enum</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetEnumDescription(value As Integer, Type As Type) As String
            ' Type.GetEnumName gives the member name for value, and that name is used to fetch the
            ' member's field so its attributes can be read.
            Dim field As System.Reflection.FieldInfo = Type.GetField(Type.GetEnumName(value))
            If field Is Nothing Then Return Nothing
            Return GetEnumDescription(Type.GetField(Type.GetEnumName(value)))
        End Function

        ''' <summary>
        ''' Returns the description for the provided value
        ''' </summary>
        ''' <param name="field">The field that holds a description</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetEnumDescription(field As Reflection.FieldInfo) As String
            ' DescriptionAttribute is read without looking at inherited attributes. If one is
            ' present, the first one supplies the text; otherwise the member name itself is
            ' returned, so a found field always yields some text.
            Dim attributes() As Object = field.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)
            If attributes.Length > 0 Then
                Return CType(attributes(0), System.ComponentModel.DescriptionAttribute).Description
            Else
                Return field.Name
            End If
        End Function

        ''' <summary>
        ''' Populates a but not committing marker supplies
        ''' </summary>
        ''' <returns>List of Models.SNMPSupplyLevel</returns>
        ''' <remarks></remarks>
        Public Function ListMarkerSuppliesLevels() As List(Of Models.SNMPSupplyLevel)
            ' One SNMPSupplyLevel is built per supplies row, except for toners, toner cartridges,
            ' rows whose type cannot be mapped and rows whose level is -1. Toners are reported by
            ' ListTonerLevels instead.
            Dim objReturn As New List(Of Models.SNMPSupplyLevel)
            Dim objMarkerSupply As Models.SNMPSupplyLevel
            'Gets the Index Values
            Dim arrIndexValues() As String = SNMPHelper.GetIndexValues(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.2")
            For Each Value In arrIndexValues
                Dim strClassType As String
                Dim strType As String
                Dim strColorant As String

                Dim objSupplyType As Models.SNMPSupplyLevel.SupplyTypes
                Dim intSupplyValue As Integer
                Dim blnHasError As Boolean = False

                strClassType = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.4", Value, True)
                strType = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.5", Value, True)
                strColorant = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.3", Value, True)

                ' An unmapped or unparsable type throws ArgumentException from GetSupplyType.
                ' Catching it here marks only this row as skipped, and the loop goes on.
                Try
                    objSupplyType = GetSupplyType(strType)
                Catch exArgument As ArgumentException
                    blnHasError = True
                End Try

                ' The level is read for every row, including ones already marked skipped. A
                ' FormatException from GetMarkerSupplyLevel is not caught here and ends the whole
                ' listing.
                intSupplyValue = GetMarkerSupplyLevel(Value)

                If Not blnHasError = True Then
                    If Not objSupplyType = Models.SNMPSupplyLevel.SupplyTypes.Toner AndAlso Not objSupplyType = Models.SNMPSupplyLevel.SupplyTypes.TonerCartridge Then
                        If Not intSupplyValue = -1 Then
                            'Load object
                            objMarkerSupply = New Models.SNMPSupplyLevel
                            objMarkerSupply.ClassType = GetClassType(strClassType)
                            objMarkerSupply.SupplyType = objSupplyType
                            ' SupplyNumber has no source in this table and is set to
                            ' Integer.MinValue.
                            objMarkerSupply.SupplyNumber = Integer.MinValue
                            ' strColorant is the colorant column of the supplies row, an index
                            ' into the colorant table. Passing False gives NotApplicable rather
                            ' than Black when no colour word is found.
                            objMarkerSupply.ColorType = GetColorType(strColorant, False)
                            ' The -3 flag is kept as SupplyNearEnd, and Value becomes
                            ' Integer.MinValue, so no level is reported alongside the flag.
                            If intSupplyValue = -3 Then
                                objMarkerSupply.SupplyNearEnd = True
                                objMarkerSupply.Value = Integer.MinValue
                            Else
                                objMarkerSupply.Value = intSupplyValue
                            End If

                            'Add object to list of marker supplies
                            objReturn.Add(objMarkerSupply)
                        End If
                    End If
                End If
            Next
            Return objReturn
        End Function

        ''' <summary>
        ''' List of Toner Levels
        ''' </summary>
        ''' <param name="blnReadingsValid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ListTonerLevels(ByRef blnReadingsValid As Boolean) As List(Of Models.TonerLevel)
            ' One TonerLevel is reported per toner or toner cartridge row. It uses the same level,
            ' unit and capacity rules as GetMarkerSupplyLevel, with the level computed for class 3
            ' rows and with TonerLow set for the -3 flag.
            Dim strClassType As String
            Dim strLevel As String
            Dim strSupplyUnit As String
            Dim strMaxCapacity As String
            Dim intSupplyUnit As Integer
            Dim intMaxCapacity As Integer
            Dim objTonerType As Models.TonerLevel.TonerTypes
            Dim intLevel As Integer = -2
            Dim objTonerLevels As List(Of String) = New List(Of String)

            Dim objNodes As Dictionary(Of Oid, AsnType)
            Dim objTonerLevel As Models.TonerLevel
            Dim objReturn As List(Of Models.TonerLevel) = New List(Of Models.TonerLevel)
            ' The flag starts False and turns True only once some toner row has a non-negative
            ' level in a known unit. Callers can then tell an empty list, or a list of flagged-only rows, from
            ' real readings.
            blnReadingsValid = False

            'A value of 3 = Toner, 21 = Toner Cartridge

            objNodes = SNMPHelper.GetResultSubset(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.5", "", False)
            ' GetResultSubset narrows the cached table to the type column. An empty subset leaves
            ' the list empty and blnReadingsValid False.
            If objNodes.Count > 0 Then

                'Get OIDs with a value of 3 or 21 (Toner)
                objTonerLevels = (From objOID In objNodes Where objOID.Value.ToString = "3" OrElse objOID.Value.ToString = "21" Select objOID.Key.ToString.Replace("1.3.6.1.2.1.43.11.1.1.5", "")).ToList

                ' Each key is the row suffix left after removing the type column prefix from the
                ' full OID. For example, 1.3.6.1.2.1.43.11.1.1.5.1.2 becomes ".1.2", which then
                ' addresses the class, level, unit, capacity and colorant columns of that row.
                For Each TonerKey In objTonerLevels
                    strClassType = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.4", TonerKey, True)
                    strLevel = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.9", TonerKey, True)
                    strSupplyUnit = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.7", TonerKey, True)
                    strMaxCapacity = SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.8", TonerKey, True)
                    ' The colorant index goes through the public GetColorType overload, so a toner
                    ' with no readable colour is reported as Black.
                    objTonerType = GetColorType(SNMPHelper.GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.3", TonerKey, True))

                    If Not strSupplyUnit = String.Empty Then
                        intSupplyUnit = Convert.ToInt32(strSupplyUnit)
                    Else
                        intSupplyUnit = 2
                    End If
                    ' The capacity is reset to 0 for each row that has none, so a value from one
                    ' toner row cannot carry into the next, since the variable lives outside the
                    ' loop.
                    If Not strMaxCapacity = String.Empty Then
                        intMaxCapacity = Convert.ToInt32(strMaxCapacity)
                    Else
                        intMaxCapacity = 0
                    End If
                    ' A row missing its class or level text is skipped, and no TonerLevel is
                    ' created for it.
                    If Not strClassType = String.Empty AndAlso Not strLevel = String.Empty Then
                        objTonerLevel = New Models.TonerLevel
                        objTonerLevel.TonerType = objTonerType
                        ' Each reading is stamped with the local clock at the moment its row is
                        ' processed, not with a time from the device.
                        objTonerLevel.DateTime = Now()
                        If strClassType = "3" Then
                            intLevel = Convert.ToInt32(strLevel)
                            ' The -3 flag sets TonerLow and puts Integer.MinValue in
                            ' TonerRemaining, so no numeric level is reported with it.
                            If intLevel = -3 Then
                                'Minus three means that the test is true.
                                objTonerLevel.TonerRemaining = Integer.MinValue
                                objTonerLevel.TonerLow = True
                            ElseIf intLevel >= 0 Then
                                ' Added support for percentage based supplies
                                If intSupplyUnit = 19 Then
                                    objTonerLevel.TonerRemaining = intLevel
                                ElseIf intSupplyUnit > 2 Then
                                    ' Else TotalCapacity is defined via the HostID implementation
                                    ' then use the PHOENIX formula to find the percentage
                                    If intMaxCapacity > 0 Then
                                        ' Worked example: a level of 600 with a capacity of 2400
                                        ' gives 600 / 2400 * 100 = 25, converted to Integer on
                                        ' assignment.
                                        objTonerLevel.TonerRemaining = (intLevel / intMaxCapacity) * 100
                                    Else
                                        objTonerLevel.TonerRemaining = intLevel
                                    End If
                                Else
                                    ' A unit of 2 or less gives no reading, so the row is dropped.
                                    objTonerLevel = Nothing
                                End If
                                ' OrElse keeps the flag True once any earlier row has set it, so
                                ' later dropped rows cannot clear it.
                                blnReadingsValid = blnReadingsValid OrElse objTonerLevel IsNot Nothing
                            Else
                                ' Negative levels other than -3 discard the row.
                                objTonerLevel = Nothing
                            End If
                        End If
                        If Not objTonerLevel Is Nothing Then
                            objReturn.Add(objTonerLevel)
                        End If

                    End If

                Next
            End If

            Return objReturn
        End Function


        ''' <summary>
        ''' Alert Hierarchy
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ListAlerts() As List(Of Models.SNMPAlert)
            ' One SNMPAlert is built per row of the cached alert table whose index parses as an
            ' integer. For each row it reads severity, sub-unit type and sub-unit index, location,
            ' code and description.
            Dim objReturn As List(Of Models.SNMPAlert) = New List(Of Models.SNMPAlert)
            Dim objAlert As Models.SNMPAlert
            Dim arrIndexes() As String
            Dim strSeverityLevel As String
            Dim strSubUnitType As String
            Dim strSubUnitSubType As String
            Dim strLocation As String
            Dim strAlertCode As String
            Dim strConsoleDisplayBuffer As String
            Dim strDescription As String

            ' Indexes come from the severity column, so an alert row without a severity entry is
            ' not listed.
            arrIndexes = SNMPHelper.GetIndexValues(AlertResults, "1.3.6.1.2.1.43.18.1.1.2")
            For Each Index In arrIndexes

                ' No Need to call FixOIDString, the Replace(".1.", "") takes care of the difference
                strSeverityLevel = SNMPHelper.GetResultValueByOID(AlertResults, "1.3.6.1.2.1.43.18.1.1.2", Index, True)
                strSubUnitType = SNMPHelper.GetResultValueByOID(AlertResults, "1.3.6.1.2.1.43.18.1.1.4", Index, True)
                Dim objSubUnitType As Models.SNMPAlert.SubUnitTypes = GetSubUnitType(strSubUnitType)
                strSubUnitSubType = SNMPHelper.GetResultValueByOID(AlertResults, "1.3.6.1.2.1.43.18.1.1.5", Index, True)
                strLocation = SNMPHelper.GetResultValueByOID(AlertResults, "1.3.6.1.2.1.43.18.1.1.6", Index, True)
                strAlertCode = SNMPHelper.GetResultValueByOID(AlertResults, "1.3.6.1.2.1.43.18.1.1.7", Index, True)

                ' Console Display Buffer on Alert Page
                If objSubUnitType = Models.SNMPAlert.SubUnitTypes.ConsoleDisplayBuffer Then
                    Dim objNodeList As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.2.1.43.16.5")
                    strConsoleDisplayBuffer = SNMPHelper.GetResultValueByOID(objNodeList, "1.3.6.1.2.1.43.16.5.1.2", ".1." & strSubUnitSubType, True)
                Else
                    strConsoleDisplayBuffer = SNMPHelper.GetResultValueByOID(AlertResults, "1.3.6.1.2.1.43.18.1.1.8", Index, True)
                End If
                strDescription = strConsoleDisplayBuffer

                objAlert = New Models.SNMPAlert
                ' Alert indexes look like ".1.7", and removing ".1." leaves "7". An index that
                ' still does not parse after that is skipped without logging.
                If Integer.TryParse(Index.Replace(".1.", ""), objAlert.AlertIndex) Then
                    ' Any exception inside this block is logged and only that alert is dropped;
                    ' the loop continues. Examples are a non-numeric sub-unit index or location,
                    ' or a conversion failing inside GetSubUnitName.
                    Try
                        objAlert.AlertIndex = Convert.ToInt32(Index.Replace(".1.", ""))
                        objAlert.SeverityLevel = GetSeverityLevelType(strSeverityLevel)
                        objAlert.SubUnitType = GetSubUnitType(strSubUnitType)
                        objAlert.SubUnitSubType = Convert.ToInt32(strSubUnitSubType)
                        ' Building the sub-unit name costs one more table walk per alert through
                        ' GetSubUnitName.
                        objAlert.SubUnitName = GetSubUnitName(objSubUnitType, strSubUnitSubType, strLocation)
                        objAlert.Location = Convert.ToInt32(strLocation)
                        objAlert.AlertCode = GetAlertCode(strAlertCode)
                        objAlert.Description = strDescription

                        'Add the new obejct to the list.
                        objReturn.Add(objAlert)
                    Catch ex As Exception
                        'Continue the loop.
                        LogException(ex)
                    End Try
                End If
            Next

            Return objReturn
        End Function

        ''' <summary>
        ''' Parse the String into a supported type
        ''' </summary>
        ''' <param name="value">The value to be parsed.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ParsePowerStatus(value As String) As Models.AquosTelemetry.AquosPowerStates
            ' Empty text, and anything Enum.Parse rejects, give Unknown. Enum.Parse also accepts
            ' numeric strings, so a number with no named member comes back as that raw enum value
            ' rather than Unknown.
            If value = String.Empty Then Return Models.AquosTelemetry.AquosPowerStates.Unknown
            Try
                Return CType([Enum].Parse(GetType(Models.AquosTelemetry.AquosPowerStates), value), Models.AquosTelemetry.AquosPowerStates)
            Catch ex As Exception
                Return Models.AquosTelemetry.AquosPowerStates.Unknown
            End Try
        End Function

        ''' <summary>
        ''' Parses the input mode into a supported type
        ''' </summary>
        ''' <param name="value">The value to be parsed.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ParseInputMode(value As String) As Models.AquosTelemetry.AquosInputModes
            ' This follows the same rules as ParsePowerStatus: empty or rejected text gives
            ' Unknown, and a numeric string parses even without a matching member.
            If value = String.Empty Then Return Models.AquosTelemetry.AquosInputModes.Unknown
            Try
                Return CType([Enum].Parse(GetType(Models.AquosTelemetry.AquosInputModes), value), Models.AquosTelemetry.AquosInputModes)
            Catch ex As Exception
                Return Models.AquosTelemetry.AquosInputModes.Unknown
            End Try
        End Function

        ''' <summary>
        ''' Converts the value into a usable form.
        ''' </summary>
        ''' <param name="value">The value to be parsed.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ParseSignalState(value As String) As Models.AquosTelemetry.AquosSignalStates
            ' This follows the same rules as ParsePowerStatus: empty or rejected text gives
            ' Unknown.
            If value = String.Empty Then Return Models.AquosTelemetry.AquosSignalStates.Unknown
            Try
                Return CType([Enum].Parse(GetType(Models.AquosTelemetry.AquosSignalStates), value), Models.AquosTelemetry.AquosSignalStates)
            Catch ex As Exception
                Return Models.AquosTelemetry.AquosSignalStates.Unknown
            End Try
        End Function

        ''' <summary>
        ''' Converts the value into a usable form.
        ''' </summary>
        ''' <param name="value">The value to be parsed.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ParseMonitorState(value As String) As Models.AquosTelemetry.AquosMonitorStates
            ' This follows the same rules as ParsePowerStatus: empty or rejected text gives
            ' Unknown.
            If value = String.Empty Then Return Models.AquosTelemetry.AquosMonitorStates.Unknown
            Try
                Return CType([Enum].Parse(GetType(Models.AquosTelemetry.AquosMonitorStates), value), Models.AquosTelemetry.AquosMonitorStates)
            Catch ex As Exception
                Return Models.AquosTelemetry.AquosMonitorStates.Unknown
            End Try
        End Function

        ''' <summary>
        ''' Aquos
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetAquosBoardData() As Models.AquosTelemetry
            'Gets the status of the display via SNMP
            Dim objTelemetry As New Models.AquosTelemetry
            ' One display's telemetry is read from three subtree walks and one Get, in a fixed
            ' order. Each value is taken from the subset of rows that GetResultSubsetByValue picks
            ' for a label text, and looked up with an empty index suffix.
            Dim objDevice As Dictionary(Of Oid, AsnType)
            Dim objFiltered As Dictionary(Of Oid, AsnType)
            Dim objVariableBindings As Dictionary(Of Oid, AsnType)
            Dim objResults As Dictionary(Of Oid, AsnType)
            'Get the power status of the device
            objDevice = SNMPWrapper.List("1.3.6.1.2.1.25.3.2")
            'Get the value of the LCD Monitor
            objFiltered = SNMPHelper.GetResultSubsetByValue(objDevice, "1.3.6.1.2.1.25.3.2", "LCD Monitor", True)
            ' Power status comes from column 5 of the device table within the "LCD Monitor"
            ' subset. It is passed through ParsePowerStatus, so empty text gives Unknown rather
            ' than an error.
            objTelemetry.PowerStatus = ParsePowerStatus(SNMPHelper.GetResultValueByOID(objFiltered, "1.3.6.1.2.1.25.3.2.1.5", "", False))

            'Get the input mode and signal status here
            objVariableBindings = SNMPWrapper.List("1.3.6.1.4.1.2385.1.1.3.2")
            'Get the value for the Input Mode
            objFiltered = SNMPHelper.GetResultSubsetByValue(objVariableBindings, "1.3.6.1.4.1.2385.1.1.3.2", "Input Mode", True)
            'Get the input mode based on the value
            objTelemetry.InputMode = ParseInputMode(SNMPHelper.GetResultValueByOID(objFiltered, "1.3.6.1.4.1.2385.1.1.3.2.1.3", "", False))
            ' Input mode and signal status are both read from the same "Input Mode" subset, from
            ' columns 3 and 4 respectively.
            objTelemetry.SignalStatus = ParseSignalState(SNMPHelper.GetResultValueByOID(objFiltered, "1.3.6.1.4.1.2385.1.1.3.2.1.4", "", False))

            ' Monitor status and the error code come from the subset matched by the text "SHARP".
            ' The error code is parsed as an Integer and written as eight hex digits, so 255
            ' becomes 000000FF. Integer.Parse throws on empty or non-numeric text, and that ends
            ' this method.
            objResults = SNMPHelper.GetResultSubsetByValue(objVariableBindings, "1.3.6.1.4.1.2385.1.1.3.2", "SHARP", False)
            objTelemetry.MonitorStatus = ParseMonitorState(SNMPHelper.GetResultValueByOID(objResults, "1.3.6.1.4.1.2385.1.1.3.2.1.4", "", False))
            'Gets the error code to Hex(8 Digits)
            objTelemetry.ErrorCode = Integer.Parse(SNMPHelper.GetResultValueByOID(objResults, "1.3.6.1.4.1.2385.1.1.3.2.1.6", "", False)).ToString("X8")

            'get the firmware here
            objTelemetry.FirmwareVersion = SNMPHelper.GetValue(SNMPWrapper.Get("1.3.6.1.4.1.2385.1.1.1.2.1.2"))

            'get information from the other trough
            Dim objRunTime As Dictionary(Of Oid, AsnType) = SNMPWrapper.List("1.3.6.1.4.1.2385.1.1.19.2")
            ' Usage time is column 3 of the "Panel Usage Time" row. Integer.Parse throws when that
            ' text is empty or not a number, so the whole telemetry read fails in that case.
            Dim objPanelRunTime As Dictionary(Of Oid, AsnType) = SNMPHelper.GetResultSubsetByValue(objRunTime, "1.3.6.1.4.1.2385.1.1.19.2.1.4", "Panel Usage Time", True)
            objTelemetry.UsageTime = Integer.Parse(SNMPHelper.GetResultValueByOID(objPanelRunTime, "1.3.6.1.4.1.2385.1.1.19.2.1.3", "", False))

            Return objTelemetry
        End Function

        ''' <summary>
        ''' List of Job Counters
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ListJobCounters() As Data.JobCounterList
            ' Job counters come from whatever provider MeterReadingProviderBase.Create returns for
            ' this device. That provider is given this instance's wrapper rather than building
            ' another.
            Dim objProvider As SNMP.MeterReadingProviders.MeterReadingProviderBase = SNMP.MeterReadingProviders.MeterReadingProviderBase.Create(Device, SNMPWrapper)
            Dim objJobCounters As Data.JobCounterList = objProvider.ListJobCounters()
            Return objJobCounters
        End Function

#End Region

    End Class
End Namespace
