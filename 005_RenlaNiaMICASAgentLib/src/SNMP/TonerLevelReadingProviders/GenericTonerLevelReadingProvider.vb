' Reads toner levels from supply rows already held in SNMPProvider.SuppliesResults and sends no
' new queries. Rows are picked by their type column (.5 equal to 3 or 21). For each picked index,
' the class, level, unit, capacity and colorant columns are read with the same index suffix. For
' class 3 rows the level becomes a percentage, a raw value or a low flag, and ReadingsValid
' records whether any row gave a reading of zero or more.
Imports SnmpSharpNet

Namespace SNMP.TonerLevelReadingProviders
    Public Class GenericTonerLevelReadingProvider
        Inherits TonerLevelReadingProviderBase

        Sub New(ByVal Device As Data.MfpDevice)
            MyBase.New(Device)
        End Sub

        Public Overrides Function ListTonerLevels() As List(Of Models.TonerLevel)
            Dim strClass As String, strLevel As String, strSupplyUnit As String
            Dim strMaxCapacity As String, intSupplyUnit As Integer, intMaxCapacity As Integer, objTonerType As Models.TonerLevel.TonerTypes
            Dim intLevel As Integer = -2
            Dim objIndexes As New List(Of String)
            Dim objPartialResult As Dictionary(Of Oid, AsnType)
            Dim objTonerLevel As Models.TonerLevel
            Dim lstTonerLevels As New List(Of Models.TonerLevel)

            ' Stays False unless at least one consumed-supply row reports a level of zero or more in a
            ' known unit.
            ReadingsValid = False

            ' Only the type column is taken here to find row indexes; the other columns are read
            ' from the full SuppliesResults.
            objPartialResult = SNMPHelper.GetResultSubset(SNMPProvider.SuppliesResults, "1.3.6.1.2.1.43.11.1.1.5", "", False)
            If objPartialResult.Count > 0 Then
                ' The suffix is the key with the column prefix removed, so it keeps its leading
                ' dot. For example, the key ending ".5.1.2" yields ".1.2", which is then passed as
                ' the index.
                objIndexes = (From objOID In objPartialResult Where objOID.Value.ToString = "3" OrElse objOID.Value.ToString = "21" Select objOID.Key.ToString.Replace("1.3.6.1.2.1.43.11.1.1.5", "")).ToList
                For Each strKey In objIndexes
                    strClass = SNMPHelper.GetResultValueByOID(SNMPProvider.SuppliesResults, "1.3.6.1.2.1.43.11.1.1.4", strKey, True)
                    strLevel = SNMPHelper.GetResultValueByOID(SNMPProvider.SuppliesResults, "1.3.6.1.2.1.43.11.1.1.9", strKey, True)
                    strSupplyUnit = SNMPHelper.GetResultValueByOID(SNMPProvider.SuppliesResults, "1.3.6.1.2.1.43.11.1.1.7", strKey, True)
                    strMaxCapacity = SNMPHelper.GetResultValueByOID(SNMPProvider.SuppliesResults, "1.3.6.1.2.1.43.11.1.1.8", strKey, True)
                    objTonerType = SNMPProvider.GetColorType(SNMPHelper.GetResultValueByOID(SNMPProvider.SuppliesResults, "1.3.6.1.2.1.43.11.1.1.3", strKey, True))

                    If strSupplyUnit <> String.Empty Then
                        ' Convert.ToInt32 throws on non-numeric text, which ends the whole
                        ' listing. The same holds for capacity and level.
                        intSupplyUnit = Convert.ToInt32(strSupplyUnit)
                    Else
                        ' With no unit, 2 fails both unit branches below, so the entry is dropped.
                        intSupplyUnit = 2
                    End If
                    If strMaxCapacity <> String.Empty Then
                        intMaxCapacity = Convert.ToInt32(strMaxCapacity)
                    Else
                        ' A capacity of 0 turns off scaling further down, so the raw level is
                        ' kept.
                        intMaxCapacity = 0
                    End If

                    If strClass <> String.Empty AndAlso strLevel <> String.Empty Then
                        objTonerLevel = New Models.TonerLevel
                        objTonerLevel.TonerType = objTonerType
                        ' Each reading is stamped with the local time at which it was listed.
                        objTonerLevel.DateTime = Now

                        If strClass = "3" Then
                            intLevel = Convert.ToInt32(strLevel)
                            ' A level of -3 is stored as low, with TonerRemaining set to
                            ' Integer.MinValue, and does not set ReadingsValid.
                            If intLevel = -3 Then
                                objTonerLevel.TonerRemaining = Integer.MinValue
                                objTonerLevel.TonerLow = True
                            ElseIf intLevel >= 0 Then
                                ' Unit 19 takes the level as already being a percentage.
                                If intSupplyUnit = 19 Then
                                    objTonerLevel.TonerRemaining = intLevel
                                ElseIf intSupplyUnit > 2 Then
                                    If intMaxCapacity > 0 Then
                                        ' Any other unit above 2 is scaled to a percentage of
                                        ' capacity. For example, a level of 350 with a capacity of
                                        ' 700 gives 50. Math.Round rounds halves to even, so 25 of
                                        ' 200 (12.5) gives 12.
                                        objTonerLevel.TonerRemaining = Convert.ToInt32(Math.Round(intLevel / intMaxCapacity * 100))
                                    Else
                                        ' With no known capacity, the raw level is stored
                                        ' unscaled.
                                        objTonerLevel.TonerRemaining = intLevel
                                    End If
                                Else
                                    ' A unit of 2 or less gives no reading, so the row is dropped.
                                    objTonerLevel = Nothing
                                End If
                                ReadingsValid = ReadingsValid OrElse objTonerLevel IsNot Nothing
                            Else
                                ' A negative level other than -3 drops the row.
                                objTonerLevel = Nothing
                            End If
                        End If

                        If objTonerLevel IsNot Nothing Then
                            lstTonerLevels.Add(objTonerLevel)
                        End If
                    End If
                Next
            End If

            Return lstTonerLevels
        End Function
    End Class
End Namespace
