' Wraps a plugin list; the parameterless constructor leaves Plugins as Nothing.
Namespace Models
Public Class AgentPluginsList
    Public Property Plugins As List(Of AgentPlugin)

    Public Sub New()
    End Sub

    Public Sub New(Plugins As List(Of AgentPlugin))
        Me.Plugins = Plugins
    End Sub
End Class
End Namespace
