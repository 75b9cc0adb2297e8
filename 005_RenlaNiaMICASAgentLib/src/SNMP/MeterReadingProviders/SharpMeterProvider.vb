' Builds the job counter list for a device by walking one vendor subtree through SNMPWrapper and
' pairing each row's description (column .4) with its count (column .3) by row index. ParseValue
' turns each known description into a counter with a color type and a job type. A second pass,
' which also accepts older generic names, runs only when the first pass yields no print counts. If
' the rows report no monochrome OtherPrint counter, CreateOtherPrintCountJobCounter derives one
' from a second walk's lifetime marker count minus the print counts already collected. The
' constructor must set SNMPWrapper before either method queries through it.
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models
Imports SnmpSharpNet

Namespace SNMP.MeterReadingProviders

    Public Class SharpMeterProvider
        Inherits MeterReadingProviderBase

        ''' <summary>
        ''' Stores the wrapper in the inherited SNMPWrapper property, which both ListJobCounters and
        ''' CreateOtherPrintCountJobCounter query through.
        ''' </summary>
        Public Sub New(SNMPWrapper As SNMPWrapper)
            MyBase.New()
            Me.SNMPWrapper = SNMPWrapper
        End Sub

        Public Overrides Function ListJobCounters() As Data.JobCounterList
            Dim lstJobCounters As New JobCounterList
            Dim objSNMPResult As Dictionary(Of Oid, AsnType)
            ' One walk fetches the whole table, and every later lookup reads this in-memory result
            ' rather than querying again. An empty result skips all parsing and returns an empty
            ' list.
            objSNMPResult = SNMPWrapper.List("1.3.6.1.4.1.2385.1.1.19.2.1")

            Dim objIndexes() As String
            Dim strType As String, strValue As String
            If objSNMPResult.Count > 0 Then
                ' Row indexes come from the description column, so a row that has a count but no
                ' description is never visited.
                objIndexes = SNMPHelper.GetIndexValues(objSNMPResult, "1.3.6.1.4.1.2385.1.1.19.2.1.4")
                For Each strIndex As String In objIndexes
                    strType = SNMPHelper.GetResultValueByOID(objSNMPResult, "1.3.6.1.4.1.2385.1.1.19.2.1.4", strIndex, True)
                    strValue = SNMPHelper.GetResultValueByOID(objSNMPResult, "1.3.6.1.4.1.2385.1.1.19.2.1.3", strIndex, True)

                    ' First pass with UseOldNames False: generic names such as "prints" and
                    ' "copies" are ignored here, so they add nothing beside the detailed names.
                    ParseValue(strType, strValue, lstJobCounters, False)
                Next
                ' Fallback for devices whose rows gave no print counts: every row is read again
                ' and parsed with UseOldNames True, so the generic names are mapped as well.
                If Not lstJobCounters.HasPrintCounts Then
                    For Each strIndex As String In objIndexes
                        strType = SNMPHelper.GetResultValueByOID(objSNMPResult, "1.3.6.1.4.1.2385.1.1.19.2.1.4", strIndex, True)
                        strValue = SNMPHelper.GetResultValueByOID(objSNMPResult, "1.3.6.1.4.1.2385.1.1.19.2.1.3", strIndex, True)

                        ParseValue(strType, strValue, lstJobCounters, True)
                    Next
                End If

                ' This check runs after both passes, and the derived counter is added only when no
                ' row produced a monochrome OtherPrint counter.
                If lstJobCounters.Exists(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.OtherPrint) = False Then
                    lstJobCounters.Add(CreateOtherPrintCountJobCounter(lstJobCounters))
                End If
            End If

            Return lstJobCounters
        End Function

        ''' <summary>
        ''' Appends at most one counter to objJobCounters for one description and count pair.
        ''' Matching uses the lower-cased description, so letter case does not matter, but spacing
        ''' and punctuation must match a Case label exactly.
        ''' </summary>
        Public Sub ParseValue(strType As String, ByVal strValue As String, ByVal objJobCounters As JobCounterList, UseOldNames As Boolean)
            Dim lngValue As Integer
            Dim blnValue As Boolean

            ' A count that does not parse as an Integer, such as empty text or a number above
            ' Integer.MaxValue, adds nothing.
            blnValue = Integer.TryParse(strValue, lngValue)

            If blnValue Then
                ' A Case with an empty body matches its description but adds no counter, which is
                ' the same result as a description that is not listed.
                Select Case strType.ToLower
                    Case "black & white print count", "black & white total print count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print, lngValue))
                    Case "full color print count", "color total print count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Print, lngValue))
                    Case "two color print count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.Print, lngValue))
                    Case "single color print count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.Print, lngValue))
                    ' Generic names are honoured only on the fallback pass, and all of them map to
                    ' monochrome.
                    Case "prints"
                        If UseOldNames Then
                            objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print, lngValue))
                        End If
                    Case "total copy count"
                    Case "copies"
                        If UseOldNames Then
                            objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Copy, lngValue))
                        End If
                    Case "black & white copy count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Copy, lngValue))
                    Case "full color copy count", "color copy count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Copy, lngValue))
                    Case "two color copy count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.Copy, lngValue))
                    Case "single color copy count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.Copy, lngValue))
                    Case "black & white scan to hdd count"
                    Case "full color scan to hdd count", "color scan to hdd count"
                    Case "two color scan to hdd count"
                    Case "scan to hdd", "total scan to hdd count"
                    Case "scan to e-mail/ftp"
                    Case "black & white scanner count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Scan, lngValue))
                    Case "full color scanner count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Scan, lngValue))
                    Case "total document filing print count"
                    Case "black & white document filing print count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.DocFile, lngValue))
                    Case "full color document filing print count", "color document filing print count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.DocFile, lngValue))
                    Case "two color document filing print count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.DocFile, lngValue))
                    Case "single color document filing count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.SingleColor, JobCounter.JobCounterTypes.DocFile, lngValue))
                    Case "prints (document filing)"
                        If UseOldNames Then
                            objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.DocFile, lngValue))
                        End If
                    Case "fax receive"
                        ' A received fax has no color, so it uses the NULL color type.
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.NULL, JobCounter.JobCounterTypes.FAXReceivedLine1, lngValue))
                    Case "i-fax receive count"
                    Case "black & white total count"
                    Case "full color total count"
                    Case "two color total count"
                    Case "single color total count"
                    Case "black & white other count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.OtherPrint, lngValue))
                    Case "full color other count"
                        objJobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.OtherPrint, lngValue))
                    Case "document feeder" 'amount of pages passed through Auto DocFeeder
                    Case "duplex"
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Derives the monochrome OtherPrint count as the lifetime marker total minus the Black and
        ''' Cyan print counts that GetPrintCount returns from JobCounters, with the result clamped
        ''' at zero.
        ''' </summary>
        Public Function CreateOtherPrintCountJobCounter(ByVal JobCounters As JobCounterList) As JobCounter
            Dim objSNMPResult As Dictionary(Of Oid, AsnType), strMarkerLifeCount As String
            Dim lngTotalPrintCount As Integer
            Dim lngOtherPrintCount As Integer

            ' A separate walk supplies the total. An empty marker count gives a total of 0, and a
            ' non-empty value that is not an integer makes Integer.Parse throw out of
            ' ListJobCounters.
            objSNMPResult = SNMPWrapper.List("1.3.6.1.2.1.43.10.2")
            strMarkerLifeCount = SharpSNMPPrintMIBHelper.GetMarkerLifeCount(objSNMPResult)
            If strMarkerLifeCount <> String.Empty Then
                lngTotalPrintCount = Integer.Parse(strMarkerLifeCount)
            Else
                lngTotalPrintCount = 0
            End If

            ' When both print counts are 0, the result is 0 rather than the whole total. Example:
            ' a total of 1000 with Black 600 and Cyan 300 gives 100, but a total of 1000 with both
            ' counts at 0 gives 0.
            If JobCounters.GetPrintCount(TonerLevel.TonerTypes.Black, False) + JobCounters.GetPrintCount(TonerLevel.TonerTypes.Cyan, False) = 0 Then
                lngOtherPrintCount = 0
            Else
                lngOtherPrintCount = lngTotalPrintCount - JobCounters.GetPrintCount(TonerLevel.TonerTypes.Black, False) - JobCounters.GetPrintCount(TonerLevel.TonerTypes.Cyan, False)
            End If

            ' If the print counts exceed the total, for example 800 against 600 + 300, the
            ' difference of -100 becomes 0.
            If lngOtherPrintCount < 0 Then
                lngOtherPrintCount = 0
            End If

            Return CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.OtherPrint, lngOtherPrintCount)
        End Function
    End Class
End Namespace
