Imports System.Text
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Helpers
Imports RenlaNia.MICASAgent.Lib.Models

''' <summary>
''' The library's rules that need no database or network.
''' </summary>
Public Class LibRulesTests

    <Fact>
    Public Sub CsvQuotesOnlyWhatNeedsIt()
        ' Each assertion pins one FormatCSV case. A value is wrapped in double quotes only when it
        ' holds a comma, a quote or a line break. Inner quotes are doubled, and a CR LF inside a
        ' value is dropped rather than kept within the quotes, so "line1", CR LF, "line2" becomes
        ' "line1line2" in quotes.
        Assert.Equal("plain", CSV.FormatCSV("plain"))
        Assert.Equal("""a,b""", CSV.FormatCSV("a,b"))
        Assert.Equal("""say """"hi""""""", CSV.FormatCSV("say ""hi"""))
        Assert.Equal("""line1line2""", CSV.FormatCSV("line1" & vbCrLf & "line2"))
        ' The two-argument overloads turn special values into an empty field: (-1, -1) for a
        ' number and Date.MinValue for a date. Any other date is written as yyyy-MM-dd HH:mm:ss,
        ' and True is written as "yes".
        Assert.Equal("", CSV.FormatCSV(-1, -1))
        Assert.Equal("", CSV.FormatCSV(Date.MinValue, True))
        Assert.Equal("2024-02-03 04:05:06", CSV.FormatCSV(New Date(2024, 2, 3, 4, 5, 6), True))
        Assert.Equal("yes", CSV.FormatCSV(True, True))
    End Sub

    <Fact>
    Public Sub DelimitedReaderReadsPipeSeparatedColumnsByName()
        ' The stream uses LF line ends and pipe separators. Its first row names the columns, and
        ' the literal null in a field reads as a database null.
        Dim text As String = "Name|Enabled|Level|When|Gone" & vbLf & "first|1|off|03/02/2024 13:14:15|null" & vbLf & "last|false|7|null|x"
        Using reader As New DelimitedDataReader(New MemoryStream(Encoding.UTF8.GetBytes(text)))
            Assert.Equal(-1, reader.GetOrdinal("missing"))
            Assert.True(reader.Read())
            Assert.Equal("first", reader.GetString(reader.GetOrdinal("NAME")))
            ' The text "1" reads as True. The text "off", read as an integer, gives 0 rather than
            ' an exception.
            Assert.True(reader.GetBoolean(1))
            Assert.Equal(0, reader.GetInt32(2))
            ' "03/02/2024" reads as 3 February, so dates are parsed day first.
            Assert.Equal(New Date(2024, 2, 3, 13, 14, 15), reader.GetDateTime(3))
            Assert.True(reader.IsDBNull(4))
            Assert.True(reader.ReadLast())
            Assert.Equal("last", reader.GetString(0))
            ' A null in a date column reads as Date.MinValue through GetDateTime, not as an error.
            Assert.Equal(Date.MinValue, reader.GetDateTime(3))
            Assert.False(reader.Read())
        End Using
    End Sub

    <Fact>
    Public Sub EncryptedValuesDecryptOnlyWithTheirKeys()
        Dim dealer As Guid = Guid.NewGuid(), salt As Guid = Guid.NewGuid()
        ' The text is encrypted under the pair of Guids, and the ü checks that non-ASCII
        ' characters survive the round trip.
        Dim secret As String = Security.Encrypt("community-ü", dealer, salt)
        Assert.NotEqual("community-ü", secret)
        Assert.Equal("community-ü", Security.Decrypt(secret, dealer, salt))
        ' Encrypting Nothing gives an empty string rather than Nothing or an exception.
        Assert.Equal("", Security.Encrypt(Nothing, dealer, salt))
        Dim other As String = Nothing
        ' Decrypting under another first Guid may throw or may return different text. The test
        ' accepts either outcome and requires only that the plaintext does not come back.
        Try
            other = Security.Decrypt(secret, Guid.NewGuid(), salt)
        Catch ex As Exception
        End Try
        Assert.NotEqual("community-ü", other)
    End Sub

    <Fact>
    Public Sub AclAndLimitKeysMatchTheirNames()
        Dim acl As ACL = New ACLList().CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_01)
        ' An ACL's key is built from its feature, property, setting and sub-feature names plus a
        ' lowercase application name. CreateKey given the same parts must give the identical
        ' string.
        Assert.Equal(acl.key, ACL.CreateKey(acl.GetFeatureName(), acl.GetPropertyName(), acl.GetSettingName(), acl.GetSubFeatureName(), "application_1"))

        Dim limit As New Limit(Limit.LimitTypes.FAX2_SEND, Limit.ColorTypes.Monochrome)
        ' A limit key is the lowercased type, "colormode" and the color, joined by semicolons.
        ' CreateKey lowercases mixed-case input to the same form.
        Assert.Equal("fax2_send;colormode;monochrome", limit.key)
        Assert.Equal(limit.key, Limit.CreateKey("FAX2_SEND", "ColorMode", "Monochrome"))

        ' With True the list holds its default limits. These include a triple-color limit for
        ' print, but none for copy.
        Dim defaults As New LimitList(True)
        Assert.True(defaults.ContainsKey(Limit.CreateKey("PRINT", "ColorMode", "TripleColor")))
        Assert.False(defaults.ContainsKey(Limit.CreateKey("COPY", "ColorMode", "TripleColor")))
    End Sub

    <Fact>
    Public Sub JobCounterListKeepsTheFirstCounterAndSumsPrintCounts()
        Dim counters As New JobCounterList
        counters.Add(Counter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print, 100))
        counters.Add(Counter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print, 999))
        counters.Add(Counter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Copy, 20))
        counters.Add(Counter(JobCounter.JobColorTypes.NULL, JobCounter.JobCounterTypes.FAXReceivedLine1, 3))
        counters.Add(Counter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.OtherPrint, 5))
        counters.Add(Counter(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Print, 40))
        counters.Add(Counter(JobCounter.JobColorTypes.DualColor, JobCounter.JobCounterTypes.Copy, 2))

        Assert.Equal(6, counters.Count)
        Assert.Equal(100, counters.Item(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print).Count)
        Assert.True(counters.HasPrintCounts)
        ' Black without the flag adds monochrome print 100, monochrome copy 20 and colorless fax
        ' 3, for 123. With the flag, other print 5 is also added, for 128. Cyan sums full-color
        ' print 40 and dual-color copy 2, for 42.
        Assert.Equal(123, counters.GetPrintCount(TonerLevel.TonerTypes.Black, False))
        Assert.Equal(128, counters.GetPrintCount(TonerLevel.TonerTypes.Black, True))
        Assert.Equal(42, counters.GetPrintCount(TonerLevel.TonerTypes.Cyan, True))
    End Sub

    ''' <summary>
    ''' Builds a JobCounter with only its color, type and count set.
    ''' </summary>
    Private Shared Function Counter(color As JobCounter.JobColorTypes, type As JobCounter.JobCounterTypes, count As Integer) As JobCounter
        Return New JobCounter With {.JobColorTypeIndex = color, .JobCounterTypeIndex = type, .Count = count}
    End Function

    <Fact>
    Public Sub TheFrameworkReleaseKeyIsTheNewestProfileHereAndMapsToItsVersion()
        ' The utilities are given the test assembly's CodeBase as their location.
        Dim objUtilities As New UpdateUtilities(GetType(UpdateUtilities).Assembly.CodeBase)
        ' Mono 6.8 provides profiles up to 4.8 (4.8-api beside its runtime), and keeps no registry key.
        Assert.Equal(528040, objUtilities.GetNetFrameworkReleaseKeyFromRegistry())
        ' Each known release key maps to its version text. 378388 is not mapped, so it gives an
        ' empty string rather than an exception.
        Assert.Equal("4.8", objUtilities.GetNetFrameworkVersionByReleaseKey(528040))
        Assert.Equal("4.7.1", objUtilities.GetNetFrameworkVersionByReleaseKey(461807))
        Assert.Equal("", objUtilities.GetNetFrameworkVersionByReleaseKey(378388))
    End Sub
End Class
