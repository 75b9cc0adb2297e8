' Collects, as nested classes of string constants and integer enums, the SNMP object identifiers
' and value codes used to read printer data: Printer MIB tables under 1.3.6.1.2.1.43, Host
' Resources MIB tables under 1.3.6.1.2.1.25, and several vendor branches under the private
' enterprises arc 1.3.6.1.4.1. Nothing here runs or holds state. The OID strings are in the dotted
' form that the Get, GetNext and List methods of SNMPV1 and SNMPV3 take, and the enums give names
' to the integers those reads return.
Namespace SNMP
	Public Class SNMPReference

		Public Class OID

			Public Class PrinterMIB

				''' <summary>
				''' Each value is a table OID, one level above its entry node, so walking it returns
				''' every column of every row.
				''' </summary>
				Public Class Table

					Public Const GENERAL As String = "1.3.6.1.2.1.43.5.1"
					Public Const COVER As String = "1.3.6.1.2.1.43.6.1"
					Public Const LOCALIZATION As String = "1.3.6.1.2.1.43.7.1"
					Public Const INPUT As String = "1.3.6.1.2.1.43.8.2"
					Public Const OUTPUT As String = "1.3.6.1.2.1.43.9.2"
					Public Const MARKER As String = "1.3.6.1.2.1.43.10.2"
					Public Const MARKER_SUPPLIES As String = "1.3.6.1.2.1.43.11.1"
					Public Const MARKER_COLORANT As String = "1.3.6.1.2.1.43.12.1"
					Public Const ALERT As String = "1.3.6.1.2.1.43.18.1"
					Public Const MEDIA_PATH As String = "1.3.6.1.2.1.43.13.4"
					Public Const CHANNEL As String = "1.3.6.1.2.1.43.14.1"
					Public Const INTERPRETER As String = "1.3.6.1.2.1.43.15.1"
					Public Const CONSOLE_DISPLAY_BUFFER As String = "1.3.6.1.2.1.43.16.5"
					Public Const CONSOLE_LIGHTS As String = "1.3.6.1.2.1.43.17.6"

				End Class

				''' <summary>
				''' A column OID is the table OID, then TABLE_ENTRY_NUMBER, then the column number:
				''' "1.3.6.1.2.1.43.10.2" &amp; ".1." &amp; "2" gives MARK_TECH.
				''' </summary>
				Public Class Marker
					''' <summary>
					''' The dots on both sides let it be concatenated straight between a table OID
					''' and a column number; every Printer MIB class here repeats the same value.
					''' </summary>
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					''' <summary>
					''' A column OID names no single value: a Get needs the row's index suffix
					''' appended, whereas walking the column yields one entry per row.
					''' </summary>
					Public Const MARKER_INDEX As String = "1.3.6.1.2.1.43.10.2.1.1"
					Public Const MARK_TECH As String = "1.3.6.1.2.1.43.10.2.1.2"

				End Class

				Public Class MarkerSupplies
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const MARKER_INDEX As String = "1.3.6.1.2.1.43.11.1.1.2"
					Public Const COLORANT_INDEX As String = "1.3.6.1.2.1.43.11.1.1.3"
					''' <summary>
					''' The brackets let the reserved word Class serve as the constant's name.
					''' </summary>
					Public Const [CLASS] As String = "1.3.6.1.2.1.43.11.1.1.4"
					Public Const TYPE As String = "1.3.6.1.2.1.43.11.1.1.5"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.43.11.1.1.6"
					Public Const SUPPLY_UNIT As String = "1.3.6.1.2.1.43.11.1.1.7"
					Public Const MAX_CAPACITY As String = "1.3.6.1.2.1.43.11.1.1.8"
					''' <summary>
					''' Read against MAX_CAPACITY, a level of 1500 with a capacity of 6000 is 25
					''' percent; the Printer MIB uses negative values in both columns for special
					''' states rather than amounts.
					''' </summary>
					Public Const LEVEL As String = "1.3.6.1.2.1.43.11.1.1.9"

				End Class

				Public Class MarkerColorant
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.12.1.1.2"
					Public Const VALUE As String = "1.3.6.1.2.1.43.12.1.1.4"


				End Class

				Public Class Alert
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const SEVERITY As String = "1.3.6.1.2.1.43.18.1.1.2"
					Public Const GROUP As String = "1.3.6.1.2.1.43.18.1.1.4"
					Public Const GROUP_INDEX As String = "1.3.6.1.2.1.43.18.1.1.5"
					Public Const LOCATION As String = "1.3.6.1.2.1.43.18.1.1.6"
					Public Const CODE As String = "1.3.6.1.2.1.43.18.1.1.7"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.43.18.1.1.8"
					''' <summary>
					''' The Printer MIB defines this as the uptime tick count when the alert was
					''' raised, not a calendar time.
					''' </summary>
					Public Const TIME As String = "1.3.6.1.2.1.43.18.1.1.9"

				End Class

				''' <summary>
				''' Holds only the entry node, so a column OID here is composed as Table.GENERAL
				''' &amp; TABLE_ENTRY_NUMBER &amp; column number.
				''' </summary>
				Public Class General
					Public Const TABLE_ENTRY_NUMBER As String = ".1."

				End Class

				Public Class Cover
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.6.1.1.1"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.43.6.1.1.2"

				End Class

				Public Class Localization
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.7.1.1.1"
					Public Const LANGUAGE As String = "1.3.6.1.2.1.43.7.1.1.2"
					Public Const COUNTRY As String = "1.3.6.1.2.1.43.7.1.1.3"

				End Class

				Public Class Input
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.8.2.1.1"
					Public Const TYPE As String = "1.3.6.1.2.1.43.8.2.1.2"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.43.8.2.1.18"

				End Class

				Public Class Output
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.9.2.1.1"
					Public Const TYPE As String = "1.3.6.1.2.1.43.9.2.1.2"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.43.9.2.1.12"
				End Class

				Public Class MediaPath
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.13.4.1.1"
					Public Const TYPE As String = "1.3.6.1.2.1.43.13.4.1.9"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.43.13.4.1.10"

				End Class

				Public Class Channel
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.14.1.1.1"
					Public Const TYPE As String = "1.3.6.1.2.1.43.14.1.1.2"

				End Class

				Public Class Intepreter
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.15.1.1.1"
					Public Const FAMILY As String = "1.3.6.1.2.1.43.15.1.1.2"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.43.15.1.1.5"

				End Class

				Public Class ConsoleDisplayBuffer
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.16.5.1.1"
					Public Const TEXT As String = "1.3.6.1.2.1.43.16.5.1.2"

				End Class

				Public Class ConsoleLights
					Public Const TABLE_ENTRY_NUMBER As String = ".1."
					Public Const INDEX As String = "1.3.6.1.2.1.43.17.6.1.1"
					Public Const COLOR As String = "1.3.6.1.2.1.43.17.6.1.4"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.43.17.6.1.5"

				End Class


			End Class

			''' <summary>
			''' Constants under vendor enterprise branches carry no TABLE_ENTRY_NUMBER; each is
			''' already a complete table, entry or column OID.
			''' </summary>
			Public Class AquosBoardMIB

				Public Class Sharp

					Public Class SharpHostSystem
						Public Const SYSTEMMODULE_VERSION As String = "1.3.6.1.4.1.2385.1.1.1.2.1.2"

					End Class

					''' <summary>
					''' COUNTER_VALUE and COUNTER_DESCRIPTION equal the VALUE and DESCRIPTION
					''' strings of HostCounter below, so an edit to one class does not carry over to
					''' the other.
					''' </summary>
					Public Class HostCounterTable
						Public Const BASE As String = "1.3.6.1.4.1.2385.1.1.19.2"
						Public Const CLASSINDEX As String = "1.3.6.1.4.1.2385.1.1.19.2.1"
						Public Const COUNTER_VALUE As String = "1.3.6.1.4.1.2385.1.1.19.2.1.3"
						Public Const COUNTER_DESCRIPTION As String = "1.3.6.1.4.1.2385.1.1.19.2.1.4"

					End Class

					Public Class HostDeviceTable
						Public Const BASE As String = "1.3.6.1.4.1.2385.1.1.3.2"
						Public Const DEVICE_DESCRIPTION As String = "1.3.6.1.4.1.2385.1.1.3.2.1.3"
						Public Const DEVICE_STATE As String = "1.3.6.1.4.1.2385.1.1.3.2.1.4"
						Public Const ALERT_CODE As String = "1.3.6.1.4.1.2385.1.1.3.2.1.6"

					End Class


				End Class

			End Class

			''' <summary>
			''' The column classes spell out table OID, ".1." and column number directly: STORAGE
			''' "1.3.6.1.2.1.25.2.3" becomes DESCRIPTION "1.3.6.1.2.1.25.2.3.1.3".
			''' </summary>
			Public Class HostMIB

				Public Class Table
					Public Const STORAGE As String = "1.3.6.1.2.1.25.2.3"
					Public Const DEVICE As String = "1.3.6.1.2.1.25.3.2"

				End Class

				Public Class HostResourcesMIBStorageTable
					Public Const INDEX As String = "1.3.6.1.2.1.25.2.3.1.1"
					Public Const TYPE As String = "1.3.6.1.2.1.25.2.3.1.2"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.25.2.3.1.3"
				End Class

				Public Class HostResourcesMIBDeviceTable
					Public Const INDEX As String = "1.3.6.1.2.1.25.3.2.1.1"
					Public Const TYPE As String = "1.3.6.1.2.1.25.3.2.1.2"
					Public Const DESCRIPTION As String = "1.3.6.1.2.1.25.3.2.1.3"
					Public Const STATUS As String = "1.3.6.1.2.1.25.3.2.1.5"

				End Class

			End Class

			Public Class Sharp

				''' <summary>
				''' A row's description and value share the same index suffix under columns 4 and 3,
				''' so the results of walking both can be paired by that suffix.
				''' </summary>
				Public Class HostCounter
					Public Const BASE As String = "1.3.6.1.4.1.2385.1.1.19.2.1"
					Public Const DESCRIPTION As String = "1.3.6.1.4.1.2385.1.1.19.2.1.4"
					Public Const VALUE As String = "1.3.6.1.4.1.2385.1.1.19.2.1.3"

				End Class

				''' <summary>
				''' Each constant is HostCounter.VALUE with a fixed row index already appended, so
				''' it names one counter and can be read with a single Get rather than a walk.
				''' </summary>
				Public Class PrintColorType
					Public Const BLACK_WHITE_TOTAL As String = "1.3.6.1.4.1.2385.1.1.19.2.1.3.5.4.61"
					Public Const FULL_COLOR_TOTAL As String = "1.3.6.1.4.1.2385.1.1.19.2.1.3.5.4.63"
					Public Const TWO_COLOR_TOTAL As String = "1.3.6.1.4.1.2385.1.1.19.2.1.3.5.4.64"
					Public Const SINGLE_COLOR_TOTAL As String = "1.3.6.1.4.1.2385.1.1.19.2.1.3.5.4.80"

				End Class

			End Class

			Public Class Lexmark

				''' <summary>
				''' Columns 2 to 4 hang under BASE &amp; ".1.", and one row's type, units and value
				''' share an index suffix.
				''' </summary>
				Public Class PaperGeneralCountTable

					Public Const BASE As String = "1.3.6.1.4.1.641.6.4.2.1"
					Public Const PAPER_GENERAL_COUNT_TYPE As String = "1.3.6.1.4.1.641.6.4.2.1.1.2"
					Public Const PAPER_GENERAL_COUNT_UNITS As String = "1.3.6.1.4.1.641.6.4.2.1.1.3"
					Public Const PAPER_GENERAL_COUNT_VALUE As String = "1.3.6.1.4.1.641.6.4.2.1.1.4"

				End Class

			End Class

			Public Class Pantum

				''' <summary>
				''' The PaperSizePrintCount OIDs are also children of this BASE, so walking BASE
				''' returns them along with PRINT_COLOR_MODE.
				''' </summary>
				Public Class PrintTable

					Public Const BASE As String = "1.3.6.1.4.1.40093.1.1.3"
					Public Const PRINT_COLOR_MODE As String = "1.3.6.1.4.1.40093.1.1.3.1"

				End Class

				Public Class PaperSizePrintCount

					Public Const A4_LETTER As String = "1.3.6.1.4.1.40093.1.1.3.3"
					Public Const LEGAL_FOLIO As String = "1.3.6.1.4.1.40093.1.1.3.4"
					Public Const B5_EXECUTIVE As String = "1.3.6.1.4.1.40093.1.1.3.5"
					Public Const B6_B6ENVELOPE As String = "1.3.6.1.4.1.40093.1.1.3.6"
					Public Const OTHER As String = "1.3.6.1.4.1.40093.1.1.3.7"
					Public Const A5 As String = "1.3.6.1.4.1.40093.1.1.3.17"

				End Class

			End Class

		End Class

		Public Class Enumeration
			Public Class PrintCount
				''' <summary>
				''' Zero-based and in the same order as the four PrintColorType constants.
				''' </summary>
				Public Enum ColorTypes
					BlackAndWhite = 0
					FullColor = 1
					TwoColor = 2
					SingleColor = 3
				End Enum
			End Class

			Public Class Marker

				''' <summary>
				''' Codes 1 to 27 follow the Printer MIB marker technology numbering, so an integer
				''' read from Marker.MARK_TECH converts directly; values outside this range still
				''' convert but have no name.
				''' </summary>
				Public Enum MarkTechs
					Other = 1
					Unknown = 2
					ElectrophotographicLED = 3
					ElectrophotographicLaser = 4
					ElectrophotographicOther = 5
					ImpactMovingHeadDotMatrix9pin = 6
					ImpactMovingHeadDotMatrix24pin = 7
					ImpactMovingHeadDotMatrixOther = 8
					ImpactMovingHeadFullyFormed = 9
					ImpactBand = 10
					ImpactOther = 11
					InkjetAqueous = 12
					InkjetSolid = 13
					InkjetOther = 14
					Pen = 15
					ThermalTransfer = 16
					ThermalSensitive = 17
					ThermalDiffusion = 18
					ThermalOther = 19
					ElectroErosion = 20
					ElectroStatic = 21
					PhotographicMicrofiche = 22
					PhotographicImagesetter = 23
					PhotographicOther = 24
					IonDeposition = 25
					EBeam = 26
					Typesetter = 27

				End Enum

			End Class

			Public Class MarkerSupplies

				''' <summary>
				''' A subset of the Printer MIB supply type codes read from MarkerSupplies.TYPE;
				''' codes such as 1, 2, 5 or 11 have no member, so a Select Case over these names
				''' needs a Case Else.
				''' </summary>
				Public Enum SupplyTypes
					Toner = 3
					WasteToner = 4
					OPC = 9
					Developer = 10
					Fuser = 15
					TransferUnit = 20
					TonerCartridge = 21
					FuserOiler = 22
					Staple = 32
					Inserts = 33
					Covers = 34
				End Enum

			End Class

			Public Class Channel
				''' <summary>
				''' Printer MIB channel type codes read from Channel.TYPE; no member uses 2.
				''' </summary>
				Public Enum ChannelTypes
					Other = 1
					ChSerialPort = 3
					ChParallelPort = 4
					ChIEEE1284Port = 5
					ChSCSIPort = 6
					ChAppleTalkPAP = 7
					ChLPDServer = 8
					ChNetwareRPrinter = 9
					ChNetwarePServer = 10
					ChPort9100 = 11
					ChAppSocket = 12
					ChFTP = 13
					ChTFTP = 14
					ChDLCLLCPort = 15
					ChIBM3270 = 16
					ChIBM5250 = 17
					ChFax = 18
					ChIEEE1394 = 19
					ChTransport1 = 20
					ChCPAP = 21
					ChDCERemoteProcCall = 22
					ChONCRemoteProcCall = 23
					ChOLE = 24
					ChNamedPipe = 25
					ChPCPrint = 26
					ChServerMessageBlock = 27
					ChDPMF = 28
					ChDLLAPI = 29
					ChVxDAPI = 30
					ChSystemObjectManager = 31
					ChDECLAT = 32
					ChNPAP = 33

				End Enum

			End Class

		End Class

	End Class

End Namespace
