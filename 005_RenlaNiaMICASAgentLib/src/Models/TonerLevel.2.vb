Imports RenlaNia.MICASAgent.Lib.Data

Namespace Models

  Public Class TonerLevel

#Region "Private Declarations"

    ''' <summary>
    ''' CyanToner is the first member, so it is the value an unassigned toner type field holds.
    ''' </summary>
    Public Enum TonerTypes
      CyanToner
      MagentaToner
      YellowToner
      BlackToner
      WasteToner
    End Enum

    Private mintTonerType As TonerTypes
    Private mintTonerRemaining As Integer
    Private mintPrintCount As Integer = 0

#End Region

#Region "Constructors"

    Public Sub New()
      TonerLow = False
    End Sub

    Public Sub New(Device As MfpDevice)
      TonerLow = False
      Me.Device = Device
    End Sub

    ''' <summary>
    ''' Only stores the SNMP result dictionaries and the index value; no values are parsed from them
    ''' here.
    ''' </summary>
    Public Sub New(Device As MfpDevice, SuppliesResults As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType), ColorantResults As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType), IndexValue As String)
      TonerLow = False
      Me.Device = Device
      Me.SuppliesResults = SuppliesResults
      Me.ColorantResults = ColorantResults
      Me.IndexValue = IndexValue
    End Sub

#End Region

#Region "Properties"

    Public Property SuppliesResults As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
    Public Property ColorantResults As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
    Public Property IndexValue As String

    Public Property Device As MfpDevice

    Public Property TonerLow As Boolean

#End Region

    ''' <summary>
    ''' These read-only properties return private fields that nothing in this class sets, so they
    ''' keep their defaults (CyanToner, 0, 0) unless other code assigns them.
    ''' </summary>
    Public ReadOnly Property TonerRemaining() As Integer
      Get
        Return mintTonerRemaining
      End Get
    End Property

    Public ReadOnly Property TonerType() As TonerTypes
      Get
        Return mintTonerType
      End Get
    End Property

    Public ReadOnly Property PrintCount() As Integer
      Get
        Return mintPrintCount
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Entries are keyed by toner type, so the list holds at most one entry per type, and adding a
  ''' second entry of the same type throws an ArgumentException.
  ''' </summary>
  Public Class TonerLevelList
    Inherits System.Collections.ObjectModel.KeyedCollection(Of TonerLevel.TonerTypes, TonerLevel)
#Region "IKeyedItemList Implementation"

    Protected Overrides Function GetKeyForItem(ByVal item As TonerLevel) As TonerLevel.TonerTypes
      Return item.TonerType
    End Function

#End Region

    ''' <summary>
    ''' Returns False when the list is empty; otherwise it looks the type up by key, so no entry has
    ''' to be passed in.
    ''' </summary>
    Public Function Exists(TonerType As TonerLevel.TonerTypes) As Boolean
      If Items.Count > 0 Then
        If Contains(TonerType) Then
          Return True
        End If
      End If
      Return False
    End Function

  End Class

End Namespace
