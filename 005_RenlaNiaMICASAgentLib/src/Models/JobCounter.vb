Namespace Models

    ''' <summary>
    ''' One meter reading: a count for a pair of colour type and counter type.
    ''' </summary>
    Public Class JobCounter

        Public Property ReadingDate As Date
        Public Property JobColorTypeIndex As JobColorTypes
        Public Property JobCounterTypeIndex As JobCounterTypes
        Public Property Count As Integer

        Public Enum JobColorTypes
            NULL = 0
            Monochrome = 1
            FullColor = 2
            SingleColor = 3
            DualColor = 4
            TripleColor = 5
        End Enum

        Public Enum JobCounterTypes
            Copy = 0
            Print = 1
            DocFile = 2
            FAXReceivedLine1 = 3
            FAXReceivedLine2 = 4
            OtherPrint = 5
            Scan = 6
        End Enum

    End Class

End Namespace
