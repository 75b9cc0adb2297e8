Imports System.Reflection
Imports RenlaNia.MICASAgent.Lib

''' <summary>
''' The tests share the library's one data directory: its database is removed once per run, so
''' the first provider call creates it again from App_Data\master.sdf and DataProvider.
''' </summary>
Public NotInheritable Class TestDatabase
    Private Shared ReadOnly mobjLock As New Object
    Private Shared mblnFresh As Boolean

    Public Shared Sub EnsureFresh()
        SyncLock mobjLock
            If mblnFresh Then Return
            DeleteDatabaseFiles()
            mblnFresh = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' What a restart of the agent does to the library: its version check, which runs once per
    ''' process (DatabaseUtilities.mblnDatabaseVersionChecked), runs again for the next provider.
    ''' With deleteDatabase the database files go first, so that provider makes a first start.
    ''' </summary>
    Public Shared Sub Restart(deleteDatabase As Boolean)
        SyncLock mobjLock
            If deleteDatabase Then DeleteDatabaseFiles()
            GetType(DatabaseUtilities).GetField("mblnDatabaseVersionChecked", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        End SyncLock
    End Sub

    Private Shared Sub DeleteDatabaseFiles()
        For Each strFile As String In Directory.GetFiles(DatabaseUtilities.GetDataDirectory(), "micas-agent*.sdf")
            File.Delete(strFile)
        Next
    End Sub
End Class
