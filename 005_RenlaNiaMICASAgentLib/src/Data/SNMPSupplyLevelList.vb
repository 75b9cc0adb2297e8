' Collects supply levels keyed by a tuple of supply type and color type, so each pair appears
' once; Exists reports whether a pair is present and returns False when empty.
Imports System.Collections.ObjectModel
Imports RenlaNia.MICASAgent.Lib.Models

Namespace Data
	Public Class SNMPSupplyLevelList
	    Inherits KeyedCollection(Of Tuple(Of SNMPSupplyLevel.SupplyTypes, TonerLevel.TonerTypes), SNMPSupplyLevel)

		Protected Overrides Function GetKeyForItem(item As SNMPSupplyLevel) As Tuple(Of SNMPSupplyLevel.SupplyTypes, TonerLevel.TonerTypes)
		    Return Tuple.Create(item.SupplyType, item.ColorType)
		End Function

		Public Function Exists(Key As Tuple(Of SNMPSupplyLevel.SupplyTypes, TonerLevel.TonerTypes)) As Boolean
			If Items.Count > 0 Then
				Return Contains(Key)
			Else
				Return False
			End If
		End Function
	End Class
End Namespace
