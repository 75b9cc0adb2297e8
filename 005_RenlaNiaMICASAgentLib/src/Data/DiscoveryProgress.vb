' Tracks discovery progress: the queued items plus an item progress value that falls back to the
' number of queued items until one is set.
Imports System.Collections.Generic

Namespace Data

    Public Class DiscoveryProgress

        ''' <summary>
        ''' -1 means unset; assigning -1 again brings back the Items.Count fallback.
        ''' </summary>
        Private mintProgress As Integer = -1

        Public ItemCount As Integer
        Public Items As Generic.List(Of Data.DiscoveryQueueItem) = New Generic.List(Of Data.DiscoveryQueueItem)

		Public Property ItemProgress As Integer
			Set(value As Integer)
				mintProgress = value
			End Set
			Get
				If mintProgress = -1 Then
					Return Items.Count
				Else
					Return mintProgress
				End If
			End Get
		End Property
	End Class
End Namespace
