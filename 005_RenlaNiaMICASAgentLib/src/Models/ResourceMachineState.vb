Imports System.ComponentModel

Namespace Models

    ''' <summary>
    ''' Holds the state of the resource
    ''' </summary>
    Public Class ResourceMachineState

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New()
            ' MachineStateType is left at 0, which is ErrorCode, not None. ProductRegistrationID
            ' stays Guid.Empty in every constructor.
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New(ByVal ID As Guid, ByVal Name As String, ByVal Description As String, ByVal MachineStateType As MachineStates)
            ' DateTime is not set here and stays DateTime.MinValue. Code is left Nothing.
            Me.ID = ID
            Me.Name = Name
            Me.Description = Description
            Me.MachineStateType = MachineStateType
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New(ByVal ID As Guid, ByVal Name As String, ByVal Description As String, ByVal MachineStateType As MachineStates, ByVal EventCode As String, ByVal EventDate As Date)
            Me.ID = ID
            Me.Name = Name
            Me.Description = Description
            Me.MachineStateType = MachineStateType
            Me.Code = EventCode
            Me.DateTime = EventDate
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New(ByVal ID As Guid, ByVal Name As String, ByVal TonerType As TonerLevel.TonerTypes, ByVal TonerRemaining As Integer, ByVal TonerNumber As Integer, ByVal DateTime As DateTime)
            ' Always records a TonerLow state. Description and Code stay Nothing.
            Me.ID = ID
            Me.Name = Name
            Me.TonerType = TonerType
            Me.TonerRemaining = TonerRemaining
            Me.TonerNumber = TonerNumber
            Me.MachineStateType = MachineStates.TonerLow
            Me.DateTime = DateTime
        End Sub

        ''' <summary>
        ''' ID associated with the event
        ''' </summary>
        Public Property ID As Guid

        ''' <summary>
        ''' ProductRegistrationID
        ''' </summary>
        Public Property ProductRegistrationID As Guid

        ''' <summary>
        ''' Name of type of event
        ''' </summary>
        Public Property Name As String

        ''' <summary>
        ''' Explanation of the event
        ''' </summary>
        Public Property Description As String

        ''' <summary>
        ''' The event code
        ''' </summary>
        Public Property Code As String

        ''' <summary>
        ''' The Machine State Code
        ''' </summary>
        Public Property MachineStateType As MachineStates

        ''' <summary>
        ''' The machine state type
        ''' </summary>
        Public Property Type As Integer

        ''' <summary>
        ''' When the event occurred
        ''' </summary>
        Public Property DateTime As DateTime

        ''' <summary>
        ''' The toner type associated with this event
        ''' </summary>
        Public Property TonerType As TonerLevel.TonerTypes

        ''' <summary>
        ''' The amount of toner remaining in this event
        ''' </summary>
        Public Property TonerRemaining As Integer

        ''' <summary>
        ''' The position of the toner in the printer
        ''' </summary>
        Public Property TonerNumber As Integer

        ''' <summary>
        ''' Direct return of the event
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Fields are joined with "|" and nothing is escaped, so a pipe inside Code, Name or
            ' Description makes the fields ambiguous. Type is printed as its own number, separate
            ' from MachineStateType, and no constructor sets it, so it shows 0 unless assigned.
            Return MachineStateType.ToString + "|" + Type.ToString + "|" + Code + "|" + Name + "|" + Description + "|" + DateTime.ToString
        End Function

#Region " Enums "

        ''' <summary>
        ''' None and Unknown are negative, so the default value 0 is ErrorCode rather than an empty
        ''' state.
        ''' </summary>
        Public Enum MachineStates
            <Description("None")> <Bindable(False)> None = -1
            <Description("Unknown")> <Bindable(False)> Unknown = -2
            <Description("Error Code")> ErrorCode = 0
            <Description("Jam Code")> JamCode = 1
            <Description("Alerts")> Alerts = 2
            <Description("Maintenance Task")> MaintenanceTask = 3
            <Description("Toner Low")> <Bindable(False)> TonerLow = 4
            <Description("SNMP Alerts")> SNMPAlert = 5
            <Description("Firmware")> <Bindable(False)> Firmware = 6
            <Description("Event")> <Bindable(False)> [Event] = 7
        End Enum

#End Region

    End Class

End Namespace
