' Keeps device counters in a dictionary keyed by computer, printer, job type and colour type
' joined into one slash-separated string. Add inserts or replaces, GetDeviceUSBCounter looks up
' without throwing, and HasChanged compares a new reading against the stored one. HasChanged never
' stores anything; the stored counter only changes through Add.
Imports System.Collections.Generic

Namespace Data

    Public Class DeviceUSBCounterList
        Inherits Dictionary(Of String, Data.DeviceCounter)

        Public Shared Function GenerateKey(ByVal ComputerName As String, ByVal Printername As String, ByVal JobType As Integer, ByVal ColorType As Integer) As String
            ' For example, computer "PC1", printer "P2", job type 1 and colour type 5 give the key
            ' "PC1/P2/1/5".
            Return ComputerName + "/" + Printername + "/" + JobType.ToString + "/" + ColorType.ToString
        End Function

        Public Overloads Sub Add(ByVal ComputerName As String, ByVal Printername As String, ByVal JobType As Integer, ByVal ColorType As Integer, ByVal Counter As Data.DeviceCounter)
            Dim strKey As String = GenerateKey(ComputerName, Printername, JobType, ColorType)

            ' Existing keys are replaced, so adding the same reading twice keeps only the latest
            ' counter instead of throwing.
            If ContainsKey(strKey) Then
                Item(strKey) = Counter
            Else
                MyBase.Add(strKey, Counter)
            End If
        End Sub

        Public Function GetDeviceUSBCounter(ByVal Key As String) As Data.DeviceCounter
            ' Returns Nothing for an unknown key, where the indexer would throw.
            If ContainsKey(Key) Then Return Item(Key)

            Return Nothing
        End Function

        Public Function HasChanged(ByVal ComputerName As String, ByVal Printername As String, ByVal JobType As Integer, ByVal ColorType As Integer, ByVal Counter As Data.DeviceCounter) As Boolean
            Dim strKey As String = GenerateKey(ComputerName, Printername, JobType, ColorType)

            ' A key not yet stored counts as a change, so a first reading is always reported.
            If ContainsKey(strKey) = False Then
                Return True
            Else
                ' A stored count of 0 is always reported as changed, even when the new count is
                ' also 0.
                If Item(strKey).Count = 0 Then
                    Return True
                Else
                    Return (Item(strKey).Count <> Counter.Count)
                End If
            End If
        End Function

    End Class
End Namespace
