
Namespace Data
	''' <summary>
	''' Orders MfpDevice objects by network address: each segment split on dots or colons is
	''' left-padded to four characters, so ordinal string comparison follows numeric segment order,
	''' and Descending swaps the operands.
	''' </summary>
	Public Class MfpDeviceComparer
		Implements IComparer(Of MfpDevice)

		Public Sub New(SortOrder As MfpDevice.MfpDeviceSortOrders, Descending As Boolean)
			Me.SortOrder = SortOrder
			Me.Descending = Descending
		End Sub

		Private Property SortOrder As MfpDevice.MfpDeviceSortOrders = MfpDevice.MfpDeviceSortOrders.NetworkAddress
		Private Property Descending As Boolean

		Public Function Compare(x As MfpDevice, y As MfpDevice) As Integer Implements IComparer(Of MfpDevice).Compare
			Dim XOctets As String() = x.NetworkAddress.Split("."c, ":"c)
			Dim YOctets As String() = y.NetworkAddress.Split("."c, ":"c)

			Dim XKey As String = ""
			Dim YKey As String = ""
			For Each Octet As String In XOctets
				XKey &= Right("0000" & Octet, 4) & "."
			Next
			For Each Octet As String In YOctets
				YKey &= Right("0000" & Octet, 4) & "."
			Next

			' Swapping the operands reverses the order without negating the result.
			If Descending Then
				Return YKey.CompareTo(XKey)
			Else
				Return XKey.CompareTo(YKey)
			End If
		End Function
	End Class
End Namespace
