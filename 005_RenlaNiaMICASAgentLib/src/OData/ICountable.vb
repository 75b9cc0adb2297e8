' Lets a type expose a settable total item count, kept in the OData namespace.
Imports RenlaNia.MICASAgent.Lib.Data
Imports Newtonsoft.Json

Namespace OData

    Public Interface ICountable
        Property TotalCount As Integer
    End Interface

End Namespace
