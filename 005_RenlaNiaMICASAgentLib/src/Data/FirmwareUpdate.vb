' Holds one scheduled firmware update for a registered product, plus shared helpers for
' dot-separated version strings. A record is built either from a data reader row or from explicit
' values; when built from values it starts as Scheduled with an empty description. IsLunaFirmware
' flags versions whose first part is all letters, and FixFirmwareVersion and IsSpecialFirmware
' both leave those versions alone. CompareFirmwareVersions normalizes both strings through
' ParsedFirmwareVersion before comparing them.
Imports RenlaNia.MICASAgent.Lib.Models
Imports System.Text.RegularExpressions

Namespace Data
    Public Class FirmwareUpdate
        Public Sub New()

        End Sub

        Public Sub New(objReader As IDataReader)
            ProductRegistrationID = DataHelper.GetGUID(objReader, "ProductRegistrationID")
            ScheduledDateTime = DataHelper.GetDateTime(objReader, "ScheduledDateTime")
            ' The stored integer is turned into text and parsed back into the enum. A missing
            ' value falls back to 0 (Cancelled) through the default handed to DataHelper, and an
            ' integer with no named member still parses to that raw value.
            Status = [Enum].Parse(GetType(FirmwareUpdateStatus), DataHelper.GetInteger(objReader, "StatusIndex", 0).ToString)
            StatusDescription = DataHelper.GetString(objReader, "StatusDescription")
            NewVersion = DataHelper.GetString(objReader, "NewVersion")
            FirmwareID = DataHelper.GetGUID(objReader, "FirmwareID")
            FirmwareFilename = DataHelper.GetString(objReader, "FirmwareFilename")
        End Sub

        Public Sub New(ProductRegistrationID As Guid, ScheduledDateTime As Date, NewVersion As String, FirmwareID As Guid, FirmwareFilename As String)
            Me.ProductRegistrationID = ProductRegistrationID
            Me.ScheduledDateTime = ScheduledDateTime
            Me.NewVersion = NewVersion
            Me.FirmwareID = FirmwareID
            Me.FirmwareFilename = FirmwareFilename
            Status = FirmwareUpdateStatus.Scheduled
            StatusDescription = ""
        End Sub

        Public Property ProductRegistrationID As Guid
        Public Property ScheduledDateTime As Date
        Public Property NewVersion As String
        Public Property FirmwareID As Guid
        Public Property FirmwareFilename As String
        Public Property Status As FirmwareUpdateStatus
        Public Property StatusDescription As String

        ''' <summary>
        ''' These numbers are what the StatusIndex column holds, so renumbering them would change
        ''' how stored rows are read.
        ''' </summary>
        Public Enum FirmwareUpdateStatus As Integer
            Cancelled = 0
            Scheduled = 1
            Downloading = 2
            SendingToMFP = 3
            Failed = 98
            Complete = 99
        End Enum

        Public Shared Function FixFirmwareVersion(CurrentVersion As String, AvailableVersion As String) As String
            If CurrentVersion Is Nothing Then
                'We don't know what the current version is, just return the available version
                Return AvailableVersion
            ElseIf AvailableVersion Is Nothing Then
                Return ""
            Else
                Dim VersionParts As String() = AvailableVersion.Split(".")
                If IsLunaFirmware(AvailableVersion) Then
                    'Luna firmware, don't do any fixing
                    Return AvailableVersion
                Else
                    If CurrentVersion.Length < AvailableVersion.Length Then
                        'This is to handle OCE devices, they use a 4 part versioning system (14.0.0.00)
                        'If a user upgrades firmware and sees 14.0.0.00 as the available version,
                        'we don't want to downgrade the version to 14.0.0
                        If AvailableVersion.Substring(CurrentVersion.Length) = ".00" Then
                            Return AvailableVersion.Substring(0, CurrentVersion.Length)
                        End If
                    End If
                    Return AvailableVersion
                End If
            End If
        End Function

        Public Shared Function CompareFirmwareVersions(CurrentVersion As String, AvailableVersion As String) As Integer
            Dim CurrentVer As New ParsedFirmwareVersion(CurrentVersion)
            Dim AvailVer As New ParsedFirmwareVersion(AvailableVersion)

            Return CurrentVer.ToString.CompareTo(AvailVer.ToString)
        End Function

        Public Shared Function IsSpecialFirmware(Version As String) As Boolean
            If IsLunaFirmware(Version) Then Return False
            ' Null or strings under three characters are not special. The check reads the third
            ' character, so "1834S" counts (its third character is "3") while "16.26" does not.
            If Version Is Nothing OrElse Version.Length < 3 Then Return False
            Return Version.Substring(2, 1) <> "." 'Special Firmware (we've seen 1834S and 1834P) has a Letter at character position 3
        End Function

        ''' <summary>
        ''' True when the text before the first dot is only letters, in any case, as in "abc.1". A
        ''' leading digit or an empty first part gives False.
        ''' </summary>
        Public Shared Function IsLunaFirmware(Version As String) As Boolean
            If Version Is Nothing Then Return False
            Dim VersionParts As String() = Version.Split(".")
            If VersionParts.Length > 0 Then
                If Regex.IsMatch(VersionParts(0), "^[a-z]+$", RegexOptions.IgnoreCase) Then
                    Return True
                End If
            End If

            Return False
        End Function

        Private Class ParsedFirmwareVersion
            Public Property Major As String
            Public Property Minor As String
            Public Property Revision As String
            Public Property Build As String

            Public Sub New(Version As String)
                ' Every part defaults to "00", so missing parts and null or empty input compare as
                ' zero.
                Major = "00"
                Minor = "00"
                Revision = "00"
                Build = "00"

                If Version Is Nothing OrElse Version = String.Empty Then
                    Exit Sub
                End If

                Dim Parts As String() = Version.Split(".")

                'This class takes a firmware version number (16.26.08.00), 
                'converts each piece to 2 chars & uppercases, so it can be compared to other firmware versions

                If Parts.Length > 0 Then Major = HomogenizeVersionPart(Parts(0))
                If Parts.Length > 1 Then Minor = HomogenizeVersionPart(Parts(1))
                If Parts.Length > 2 Then Revision = HomogenizeVersionPart(Parts(2))
                If Parts.Length > 3 Then Build = HomogenizeVersionPart(Parts(3))
            End Sub

            Private Function HomogenizeVersionPart(Value As String) As String
                ' Pads on the left with zeros and keeps the last two characters, so "8" becomes
                ' "08" and "1a" becomes "1A".
                Return Right("00" & Value.ToUpper, 2)
            End Function

            Public Overrides Function ToString() As String
                Return Major & "." & Minor & "." & Revision & "." & Build
            End Function
        End Class
    End Class
End Namespace
