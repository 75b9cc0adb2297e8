Namespace WebControls
    ''' <summary>
    ''' Page links for a list shown a page at a time: previous, the page numbers and next. A click
    ''' posts back, moves CurrentPage (0-based) and raises PagerClicked.
    ''' </summary>
    Public Class PagerControl
        Inherits WebControl
        Implements IPostBackEventHandler

        ''' <summary>
        ''' Index is the page now shown and PreviousIndex the one before the click, both 0-based;
        ''' they are equal when the click lands on the same page after clamping.
        ''' </summary>
        Public Event PagerClicked(ByVal Index As Integer, ByVal PreviousIndex As Integer)

        ''' <summary>
        ''' Kept in ViewState so the page survives postbacks; 0 until set.
        ''' </summary>
        Public Property CurrentPage As Integer
            Get
                Return If(ViewState("CurrentPage") Is Nothing, 0, CInt(ViewState("CurrentPage")))
            End Get
            Set(value As Integer)
                ViewState("CurrentPage") = value
            End Set
        End Property

        Public Property PageSize As Integer
            Get
                ' Ten rows a page unless the owner sets another size.
                Return If(ViewState("PageSize") Is Nothing, 10, CInt(ViewState("PageSize")))
            End Get
            Set(value As Integer)
                ViewState("PageSize") = value
            End Set
        End Property

        ''' <summary>
        ''' The owner sets the total number of rows; the control never counts them itself.
        ''' </summary>
        Public Property RowCount As Integer
            Get
                Return If(ViewState("RowCount") Is Nothing, 0, CInt(ViewState("RowCount")))
            End Get
            Set(value As Integer)
                ViewState("RowCount") = value
            End Set
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                ' Rounds up, e.g. 25 rows at 10 a page give 3 pages; 0 rows give 0 pages, and a
                ' page size below 1 counts as 1.
                Return CInt(Math.Ceiling(RowCount / Math.Max(PageSize, 1)))
            End Get
        End Property

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            ' With one page or none, the control renders no links at all.
            If PageCount <= 1 Then Return
            ' Previous is disabled on the first page, next on the last, and the current page
            ' number shows as plain text.
            RenderLink(writer, "&laquo;", CurrentPage - 1, CurrentPage > 0)
            For intPage As Integer = 0 To PageCount - 1
                RenderLink(writer, (intPage + 1).ToString(), intPage, intPage <> CurrentPage)
            Next
            RenderLink(writer, "&raquo;", CurrentPage + 1, CurrentPage < PageCount - 1)
        End Sub

        Private Sub RenderLink(ByVal writer As HtmlTextWriter, ByVal Text As String, ByVal Index As Integer, ByVal Enabled As Boolean)
            If Enabled Then
                ' The link posts back to this control with the index as its argument, which
                ' arrives in RaisePostBackEvent; Text is written raw, so entities such as &laquo;
                ' render as symbols.
                writer.Write("<a href=""" & Page.ClientScript.GetPostBackClientHyperlink(Me, Index.ToString()) & """>" & Text & "</a> ")
            Else
                writer.Write("<span>" & Text & "</span> ")
            End If
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim intPrevious As Integer = CurrentPage
            ' The argument is clamped to the pages that exist now: with 3 pages, "5" gives 2 and
            ' "-1" gives 0; with no pages it gives 0. A non-numeric argument throws.
            CurrentPage = Math.Max(0, Math.Min(Integer.Parse(eventArgument), Math.Max(PageCount - 1, 0)))
            ' Raised on every click, even when the clamped page equals the previous one.
            RaiseEvent PagerClicked(CurrentPage, intPrevious)
        End Sub
    End Class
End Namespace
