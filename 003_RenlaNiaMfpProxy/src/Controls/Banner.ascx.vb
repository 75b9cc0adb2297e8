''' <summary>
''' The banner every page shows: links between the site's pages.
''' </summary>
Public Class Banner
    Inherits UserControl
End Class
