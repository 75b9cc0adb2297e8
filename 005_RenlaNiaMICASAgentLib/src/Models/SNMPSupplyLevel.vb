' Describes one supply reading: its class, supply type, toner colour, level, SKU, position,
' near-end flag, and when it was added and changed. The constructor gives records that were never
' filled fixed starting values that code can test for.
Imports System.ComponentModel

Namespace Models

    Public Class SNMPSupplyLevel

#Region " Constructors"

        Public Sub New()
            MyBase.new()

            ' Empty rather than Nothing, so string calls on a record whose SKU was never set do
            ' not fail.
            Me.SKU = String.Empty
            ' Integer.MinValue marks the supply number as not yet assigned.
            Me.SupplyNumber = Integer.MinValue
            Me.SupplyNearEnd = False

        End Sub

#End Region

#Region " Public Properties"

        Public Property ClassType As ClassTypes
        Public Property SupplyType As SupplyTypes
        Public Property ColorType As TonerLevel.TonerTypes
        Public Property Value As Integer
        Public Property SKU As String
        Public Property SupplyNumber As Integer
        Public Property SupplyNearEnd As Boolean
        Public Property DateAdded As DateTime
        Public Property DateChanged As DateTime

#End Region

#Region " Enums"

        ''' <summary>
        ''' The members have explicit numbers, so casting the integer 4 gives Receptacle. An integer
        ''' with no matching member still casts but has no name.
        ''' </summary>
        Public Enum ClassTypes As Integer

            ''' <summary>
            ''' Containers of unknown type
            ''' </summary>
            Container = 3

            ''' <summary>
            ''' Devices that receive/accumulate such as a waste toner bottle or as a categorizer
            ''' </summary>
            Receptacle = 4

        End Enum

        Public Enum SupplyTypes

            ''' <summary>
            ''' Only Toner is marked Bindable(False); each member's Description gives its display
            ''' text.
            ''' </summary>
            <Description("Toner")>
            <Bindable(False)>
            Toner = 3

            <Description("Waste Toner Container")>
            WasteToner = 4

            <Description("OPC Drum")>
            OPC = 9

            <Description("Developer Drum")>
            Developer = 10

            <Description("Fuser")>
            Fuser = 15

            <Description("Transfer Unit")>
            TransferUnit = 20

            <Description("Toner Cartridge")>
            TonerCartridge = 21

            <Description("Fuser Oiler")>
            FuserOiler = 22

            <Description("Staple")>
            Staple = 32

            <Description("Inserts")>
            Inserts = 33

            <Description("Covers")>
            Covers = 34

        End Enum


#End Region

    End Class

End Namespace
