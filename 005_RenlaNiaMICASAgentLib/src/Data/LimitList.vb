' Keeps a device's limits in a list sorted by each limit's key string. At most one limit exists
' per combination of job kind, property and color mode, and lookups can use Limit.CreateKey. Both
' Add overloads replace an existing entry with the same key instead of failing. The Boolean
' constructor can seed the list with a fixed set of default limits.
Namespace Data
    Public Class LimitList
        Inherits SortedList(Of String, Limit)
        ''' <summary>
        ''' Creates an empty list for callers that add limits themselves.
        ''' </summary>
        Sub New()

        End Sub
        Sub New(ByVal CreateDefaultList As Boolean)

            ' Seeds 24 limits, each with Value 99999999 and ColorMode. The job kinds get different
            ' color-mode sets, so only the pairs listed here exist by default. Entries sort by key
            ' text, e.g. "copy;colormode;dualcolor" before "copy;colormode;fullcolor", not by enum
            ' order.
            If CreateDefaultList Then
                'Copy Limits
                Me.Add(New Limit(Limit.LimitTypes.COPY, Limit.ColorTypes.Monochrome))
                Me.Add(New Limit(Limit.LimitTypes.COPY, Limit.ColorTypes.SingleColor))
                Me.Add(New Limit(Limit.LimitTypes.COPY, Limit.ColorTypes.DualColor))
                Me.Add(New Limit(Limit.LimitTypes.COPY, Limit.ColorTypes.FullColor))

                'Print Limits
                Me.Add(New Limit(Limit.LimitTypes.PRINT, Limit.ColorTypes.Monochrome))
                Me.Add(New Limit(Limit.LimitTypes.PRINT, Limit.ColorTypes.SingleColor))
                Me.Add(New Limit(Limit.LimitTypes.PRINT, Limit.ColorTypes.DualColor))
                Me.Add(New Limit(Limit.LimitTypes.PRINT, Limit.ColorTypes.TripleColor))
                Me.Add(New Limit(Limit.LimitTypes.PRINT, Limit.ColorTypes.FullColor))

                'ListPrint Limits
                Me.Add(New Limit(Limit.LimitTypes.LIST_PRINT, Limit.ColorTypes.Monochrome))
                Me.Add(New Limit(Limit.LimitTypes.LIST_PRINT, Limit.ColorTypes.FullColor))

                'Fax Limits
                Me.Add(New Limit(Limit.LimitTypes.FAX_SEND, Limit.ColorTypes.Monochrome))
                Me.Add(New Limit(Limit.LimitTypes.FAX2_SEND, Limit.ColorTypes.Monochrome))
                Me.Add(New Limit(Limit.LimitTypes.FAX3_SEND, Limit.ColorTypes.Monochrome))

                'Ifax Limits
                Me.Add(New Limit(Limit.LimitTypes.I_FAX_SEND, Limit.ColorTypes.Monochrome))

                'Scanner Limits
                Me.Add(New Limit(Limit.LimitTypes.SCANNER, Limit.ColorTypes.Monochrome))
                Me.Add(New Limit(Limit.LimitTypes.SCANNER, Limit.ColorTypes.FullColor))

                'Docfiling Print Limits
                Me.Add(New Limit(Limit.LimitTypes.DOC_FILING_PRINT, Limit.ColorTypes.Monochrome))
                Me.Add(New Limit(Limit.LimitTypes.DOC_FILING_PRINT, Limit.ColorTypes.SingleColor))
                Me.Add(New Limit(Limit.LimitTypes.DOC_FILING_PRINT, Limit.ColorTypes.DualColor))
                Me.Add(New Limit(Limit.LimitTypes.DOC_FILING_PRINT, Limit.ColorTypes.FullColor))

                'scanToHDD Limits
                Me.Add(New Limit(Limit.LimitTypes.SCAN_TO_HDD, Limit.ColorTypes.Monochrome))
                Me.Add(New Limit(Limit.LimitTypes.SCAN_TO_HDD, Limit.ColorTypes.DualColor))
                Me.Add(New Limit(Limit.LimitTypes.SCAN_TO_HDD, Limit.ColorTypes.FullColor))
            End If


        End Sub

        ''' <summary>
        ''' Sets Value on the passed instance itself before storing it, so the caller's object and
        ''' the stored entry are the same object.
        ''' </summary>
        Overloads Sub Add(ByVal Limit As Limit, ByVal Value As Integer)
            Limit.Value = Value
            Add(Limit)
        End Sub

        Overloads Sub Add(ByVal Limit As Limit)
            ' The base SortedList.Add throws on an existing key, so here a limit whose key is
            ' already present replaces the earlier entry instead, letting later additions override
            ' defaults.
            If Me.ContainsKey(Limit.key) Then
                Me.Item(Limit.key) = Limit
            Else
                MyBase.Add(Limit.key, Limit)
            End If
        End Sub
    End Class
End Namespace
