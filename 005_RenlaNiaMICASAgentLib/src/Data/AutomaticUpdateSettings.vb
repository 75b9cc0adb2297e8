' Holds the automatic update settings, either set in code or read from the current row of a data
' reader.
Namespace Data

    Public Class AutomaticUpdateSettings

        Public Sub New()
            ' Nothing
        End Sub

        Public Sub New(ByVal objReader As System.Data.IDataReader)
            IsConfigured = DataHelper.GetBoolean(objReader, "IsConfigured")
            IsEnabled = DataHelper.GetBoolean(objReader, "IsEnabled")
            NextScheduledDate = DataHelper.GetDateTime(objReader, "NextScheduledDate")
            ' The column is named DateLastUpdated but maps to LastUpdated.
            LastUpdated = DataHelper.GetDateTime(objReader, "DateLastUpdated")
        End Sub

        ''' <summary>
        ''' Parameterless construction leaves IsEnabled True and IsConfigured False; the reader
        ''' constructor always overwrites both.
        ''' </summary>
        Public Property IsEnabled As Boolean = True
        Public Property NextScheduledDate As Date
        Public Property LastUpdated As Date
        Public Property IsConfigured As Boolean = False

    End Class

End Namespace
