' Builds helper settings from one data-reader row, then works out the portal and agent services
' addresses. Addresses that are known are rewritten to a matching portal and agent pair. The
' UrlWasDefaulted flag records whether any address was filled in or replaced, so callers can tell
' stored values from substituted ones. The parameterless constructor skips this step entirely.
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.Configuration

Namespace Data

    Public Class MfpHelperSettings

        ''' <summary>
        ''' This constructor leaves every property at its default, so both URLs stay Nothing and
        ''' UrlWasDefaulted stays False.
        ''' </summary>
        Public Sub New()
            ' Default constructor
        End Sub

        Public Sub New(ByVal objReader As IDataReader)

            MFPHelperID = GetGUID(objReader, "MFPHelperID")
            Version = GetString(objReader, "Version")

            DealershipID = GetGUID(objReader, "DealershipID")
            CustomerID = GetGUID(objReader, "CustomerID")
            DealershipName = GetString(objReader, "DealershipName")
            DealershipImageUrl = GetString(objReader, "DealershipImageUrl")
            DealershipWebsiteURL = GetString(objReader, "DealershipWebsiteURL")
            DealershipEmail = GetString(objReader, "DealershipEmail")

            VerifyRegistrationVersion = GetString(objReader, "VerifyRegistrationVersion")
            WebProxyAddress = GetString(objReader, "WebProxyAddress")
            WebProxyUsername = GetString(objReader, "WebProxyUsername")
            WebProxyPassword = GetString(objReader, "WebProxyPassword")
            RequireAuthentication = GetBoolean(objReader, "RequireAuthentication")
            UseWindowsAuthentication = GetBoolean(objReader, "UseWindowsAuthentication")
            DisableRemoteSNMPWalk = GetBoolean(objReader, "DisableRemoteSNMPWalk")
            AgentAllowAutomaticRegistration = GetBoolean(objReader, "AgentAllowAutomaticRegistration")

            AgentServicesURL = GetString(objReader, "AgentServicesURL")
            RenlaNiaURL = GetString(objReader, "RenlaNiaURL")

            ' Address lookup order is the stored value, then the "renlania-serverurl" app setting,
            ' then the portal default. A missing app setting is Nothing, which VB treats as equal
            ' to String.Empty, so it also falls through to the default.
            If RenlaNiaURL = String.Empty Then
                RenlaNiaURL = ConfigurationManager.AppSettings("renlania-serverurl")
                If RenlaNiaURL = String.Empty Then
                    RenlaNiaURL = "https://portal.vendor.example"
                    _UrlWasDefaulted = True
                Else
                    Select Case RenlaNiaURL.ToLower
                        Case "http://www.legacy-portal.example", "https://www.legacy-portal.example", "http://portal.vendor.example"
                            RenlaNiaURL = "https://portal.vendor.example"
                            AgentServicesURL = "https://agent.vendor.example"
                            _UrlWasDefaulted = True
                        Case "https://dev-portal.vendor.example"
                            AgentServicesURL = "https://dev-agent.vendor.example"
                            _UrlWasDefaulted = True
                        Case "https://qa-portal.vendor.example"
                            AgentServicesURL = "https://qa-agent.vendor.example"
                            _UrlWasDefaulted = True
                        Case "http://localhost/renlania"
                            AgentServicesURL = "http://localhost/agentservices"
                            _UrlWasDefaulted = True
                        Case Else
                    End Select
                End If
            Else
                ' A stored portal URL is only remapped when it is a legacy address. Stored dev, qa
                ' or localhost addresses keep whatever agent URL was stored with them.
                Select Case RenlaNiaURL.ToLower
                    Case "http://www.legacy-portal.example", "https://www.legacy-portal.example", "http://portal.vendor.example"
                        RenlaNiaURL = "https://portal.vendor.example"
                        AgentServicesURL = "https://agent.vendor.example"
                        _UrlWasDefaulted = True
                    Case Else
                End Select
            End If

            ' This check runs after both branches. It therefore also fills the agent URL when a
            ' stored or unrecognized portal URL came with an empty agent URL.
            If AgentServicesURL = String.Empty Then
                AgentServicesURL = "https://agent.vendor.example"
                _UrlWasDefaulted = True
            End If
        End Sub

        ''' <summary>
        ''' Becomes True when any fallback or remapping above changed a URL. It cannot be reset
        ''' afterwards.
        ''' </summary>
        Public ReadOnly Property UrlWasDefaulted As Boolean
            Get
                Return _UrlWasDefaulted
            End Get
        End Property

        Private _UrlWasDefaulted As Boolean = False

        ''' <summary>
        ''' Stays Guid.Empty when the parameterless constructor is used.
        ''' </summary>
        Property MFPHelperID As Guid = Guid.Empty

        Property Version As String

        Property DealershipID As Guid

        Property CustomerID As Guid

        Property DealershipName As String

        Property DealershipImageUrl As String

        Property DealershipWebsiteURL As String

        Property DealershipEmail As String

        Property VerifyRegistrationVersion As String

        Property WebProxyAddress As String

        Property WebProxyUsername As String

        Property WebProxyPassword As String

        Property RequireAuthentication As Boolean

        Property UseWindowsAuthentication As Boolean

        Property DisableRemoteSNMPWalk As Boolean

        Property AgentServicesURL As String

        Property RenlaNiaURL As String

        Property AgentAllowAutomaticRegistration As Boolean


    End Class

End Namespace
