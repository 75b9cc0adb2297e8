' Stand-in for System.DirectoryServices.Protocols, which Mono doesn't implement: only the members that 003's
' EventService.asmx.vb (GetUserAttributesByLDAP, GetLDAPPropertyValue) uses, the LDAP protocol itself being
' handed to Mono's own Novell.Directory.Ldap. This file: the search request and what comes back.
Imports System.Collections.ObjectModel
Imports Novell.Directory.Ldap.Asn1
Imports Novell.Directory.Ldap.Rfc2251

Namespace System.DirectoryServices.Protocols

    Public MustInherit Class DirectoryRequest
    End Class

    Public MustInherit Class DirectoryResponse
    End Class

    ' The LDAP scope numbers.
    Public Enum SearchScope
        Base = 0
        OneLevel = 1
        Subtree = 2
    End Enum

    ' The LDAP result code numbers; a response only ever carries Success, a failure throws LdapException.
    Public Enum ResultCode
        Success = 0
    End Enum

    Public Class SearchRequest
        Inherits DirectoryRequest

        Public Sub New(distinguishedName As String, ldapFilter As String, scope As SearchScope, ParamArray attributeList As String())
            Me.DistinguishedName = distinguishedName
            Me.Filter = ldapFilter
            Me.Scope = scope
            Me.Attributes = If(attributeList, New String() {})
        End Sub

        Public ReadOnly Property DistinguishedName As String
        Public ReadOnly Property Filter As String
        Public ReadOnly Property Scope As SearchScope
        ' Empty: every user attribute.
        Public ReadOnly Property Attributes As String()
    End Class

    Public Class SearchResponse
        Inherits DirectoryResponse

        Friend Sub New(entries As IList(Of SearchResultEntry))
            Me.Entries = New SearchResultEntryCollection(entries)
        End Sub

        Public ReadOnly Property Entries As SearchResultEntryCollection
        Public ReadOnly Property ResultCode As ResultCode = ResultCode.Success
    End Class

    Public Class SearchResultEntryCollection
        Inherits ReadOnlyCollection(Of SearchResultEntry)

        Friend Sub New(entries As IList(Of SearchResultEntry))
            MyBase.New(entries)
        End Sub
    End Class

    Public Class SearchResultEntry
        ' From the decoded answer: the DN, then each attribute as a sequence of its name and the set of its values.
        Friend Sub New(entry As RfcSearchResultEntry)
            DistinguishedName = entry.ObjectName.stringValue()
            Attributes = New SearchResultAttributeCollection()
            For i As Integer = 0 To entry.Attributes.size() - 1
                Dim attribute = DirectCast(entry.Attributes.get_Renamed(i), Asn1Structured)
                Dim values = DirectCast(attribute.get_Renamed(1), Asn1Structured)
                Dim strings(values.size() - 1) As String
                For j As Integer = 0 To values.size() - 1
                    strings(j) = DirectCast(values.get_Renamed(j), Asn1OctetString).stringValue()
                Next
                Attributes.Add(New DirectoryAttribute(DirectCast(attribute.get_Renamed(0), Asn1OctetString).stringValue(), strings))
            Next
        End Sub

        Public ReadOnly Property DistinguishedName As String
        Public ReadOnly Property Attributes As SearchResultAttributeCollection
    End Class

    ' The entry's attributes by name, ignoring case as LDAP does; Nothing for one the entry hasn't.
    Public Class SearchResultAttributeCollection
        Private ReadOnly mAttributes As New Dictionary(Of String, DirectoryAttribute)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New()
        End Sub

        Friend Sub Add(attribute As DirectoryAttribute)
            mAttributes(attribute.Name) = attribute
        End Sub

        Default Public ReadOnly Property Item(attributeName As String) As DirectoryAttribute
            Get
                Dim attribute As DirectoryAttribute = Nothing
                mAttributes.TryGetValue(attributeName, attribute)
                Return attribute
            End Get
        End Property
    End Class

    ' One attribute's values, as strings.
    Public Class DirectoryAttribute
        Inherits ReadOnlyCollection(Of String)

        Friend Sub New(name As String, values As String())
            MyBase.New(values)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

End Namespace
