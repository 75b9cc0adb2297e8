' Keeps a machine's job counters keyed by color type and counter type, and totals selected
' counters. Each key is the two enum names joined by a semicolon, built by CreateKey, so lookups
' by the enum pair and the collection's own indexing agree. Add refuses a second counter for a
' pair already present. The totals read counters through GetValue, which treats a missing pair as
' 0.
Imports System.Collections.ObjectModel
Imports RenlaNia.MICASAgent.Lib.Models

Namespace Data
	Public Class JobCounterList
		Inherits KeyedCollection(Of String, JobCounter)

		''' <summary>
		''' Must build keys with the same CreateKey as the lookups, or Contains and Item would miss
		''' items added through Add.
		''' </summary>
		Protected Overrides Function GetKeyForItem(item As JobCounter) As String
			Return CreateKey(item.JobColorTypeIndex, item.JobCounterTypeIndex)
		End Function

		''' <summary>
		''' An empty collection answers False without a lookup.
		''' </summary>
		Public Function Exists(JobColorType As JobCounter.JobColorTypes, JobCounterType As JobCounter.JobCounterTypes) As Boolean
			If Items.Count > 0 Then
				Return Contains(CreateKey(JobColorType, JobCounterType))
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Returns Nothing only when the collection is empty. For a missing pair in a non-empty
		''' collection the base indexer throws KeyNotFoundException, so call Exists first.
		''' </summary>
		Public Function Item(JobColorType As JobCounter.JobColorTypes, JobCounterType As JobCounter.JobCounterTypes) As JobCounter
			If Items.Count > 0 Then
				Return MyBase.Item(CreateKey(JobColorType, JobCounterType))
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Scans the items for a counter with the same color and counter type and skips the add
		''' silently if one is found, instead of letting the base Add throw for a duplicate key.
		''' </summary>
		Public Overloads Sub Add(Counter As JobCounter)
			Dim Found As Boolean = False

			For Each obj As JobCounter In Me
				If obj.JobColorTypeIndex = Counter.JobColorTypeIndex AndAlso obj.JobCounterTypeIndex = Counter.JobCounterTypeIndex Then
					Found = True
					Exit For
				End If
			Next

			If Not Found Then
				MyBase.Add(Counter)
			End If
		End Sub

		Public Overloads Sub Remove(JobColorType As JobCounter.JobColorTypes, JobCounterType As JobCounter.JobCounterTypes)
			' The base Remove returns False for an absent key without throwing, and that result is
			' discarded here.
			MyBase.Remove(CreateKey(JobColorType, JobCounterType))
		End Sub

		Private Function CreateKey(JobColorType As JobCounter.JobColorTypes, JobCounterType As JobCounter.JobCounterTypes) As String
			Return JobColorType.ToString & ";" & JobCounterType.ToString
		End Function

		''' <summary>
		''' Sums the Copy, Print and DocFile counters over the Monochrome, FullColor, SingleColor,
		''' DualColor and TripleColor types, leaving out OtherPrint and fax counters. Returns True
		''' when that sum is not zero.
		''' </summary>
		Public Function HasPrintCounts() As Boolean
			Dim PrintCount As Integer = 0
			PrintCount = GetValue(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Copy) _
						 + GetValue(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print) _
						 + GetValue(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.DocFile) _
						 + GetValue(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Copy) _
						 + GetValue(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Print) _
						 + GetValue(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.DocFile) _
						 + GetValue(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.Copy) _
						 + GetValue(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.Print) _
						 + GetValue(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.DocFile) _
						 + GetValue(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.Copy) _
						 + GetValue(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.Print) _
						 + GetValue(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.DocFile) _
						 + GetValue(JobCounter.JobColorTypes.TripleColor, JobCounter.JobCounterTypes.Copy) _
						 + GetValue(JobCounter.JobColorTypes.TripleColor, JobCounter.JobCounterTypes.Print) _
						 + GetValue(JobCounter.JobColorTypes.TripleColor, JobCounter.JobCounterTypes.DocFile)
			Return PrintCount <> 0
		End Function

		''' <summary>
		''' Gets the total number of pages printed for the given toner type
		''' </summary>
		Public Function GetPrintCount(TonerType As TonerLevel.TonerTypes, IncludeOther As Boolean) As Integer
			Select Case TonerType
				Case TonerLevel.TonerTypes.Black
					Return GetValue(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Copy) _
				   + GetValue(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print) _
				   + GetValue(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.DocFile) _
				   + GetValue(JobCounter.JobColorTypes.NULL, JobCounter.JobCounterTypes.FAXReceivedLine1) _
				   + GetValue(JobCounter.JobColorTypes.NULL, JobCounter.JobCounterTypes.FAXReceivedLine2) _
				   + CInt(IIf(IncludeOther, GetValue(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.OtherPrint), 0))
				Case Else
					Return GetValue(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Copy) _
				   + GetValue(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Print) _
				   + GetValue(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.DocFile) _
				   + CInt(IIf(IncludeOther, GetValue(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.OtherPrint), 0)) _
				   + GetValue(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.Copy) _
				   + GetValue(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.Print) _
				   + GetValue(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.DocFile) _
				   + CInt(IIf(IncludeOther, GetValue(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.OtherPrint), 0)) _
				   + GetValue(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.Copy) _
				   + GetValue(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.Print) _
				   + GetValue(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.DocFile) _
				   + CInt(IIf(IncludeOther, GetValue(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.OtherPrint), 0)) _
				   + GetValue(JobCounter.JobColorTypes.TripleColor, JobCounter.JobCounterTypes.Copy) _
				   + GetValue(JobCounter.JobColorTypes.TripleColor, JobCounter.JobCounterTypes.Print) _
				   + GetValue(JobCounter.JobColorTypes.TripleColor, JobCounter.JobCounterTypes.DocFile) _
				   + CInt(IIf(IncludeOther, GetValue(JobCounter.JobColorTypes.TripleColor, JobCounter.JobCounterTypes.OtherPrint), 0))
			End Select
		End Function

		''' <summary>
		''' Checks Exists before indexing, so an absent counter yields 0 rather than an exception.
		''' </summary>
		Private Function GetValue(JobColorType As JobCounter.JobColorTypes, JobCounterType As JobCounter.JobCounterTypes) As Integer
			If Exists(JobColorType, JobCounterType) Then
				Return MyBase.Item(CreateKey(JobColorType, JobCounterType)).Count
			Else
				Return 0
			End If
		End Function
	End Class
End Namespace
