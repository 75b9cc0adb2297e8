' Answers SNMP get, get-next and list requests from a stored MIB walk instead of a live device. On
' the first access the walk lines are parsed into a list sorted by Oid, read either from the file
' named by the device's MibWalkFile or from the shared MfpDevice.SimulatorWalk text. Every value
' is returned as an OctetString inside a dictionary keyed by Oid. GetNext and List rely on the
' sorted key order to walk neighbouring OIDs.
Imports System.Collections.Generic
Imports System.IO
Imports SnmpSharpNet

Namespace Data

    Public Class SNMPSimulator

        ''' <summary>
        ''' Loaded only once by the Data property and then read by Get, GetNext and List; Nothing
        ''' means not yet loaded.
        ''' </summary>
        Private mobjData As SortedList(Of Oid, String)

#Region "Properties"
        Public Property Device As MfpDevice
#End Region

        Public Sub New()
            ' Nothing
        End Sub

        ''' <summary>
        ''' Device must be assigned before the first Get, GetNext or List call, since loading reads
        ''' its MibWalkFile; the parameterless constructor leaves it Nothing.
        ''' </summary>
        Public Sub New(ByVal Device As MfpDevice)
            Me.Device = Device
        End Sub

        Private ReadOnly Property Data As SortedList(Of Oid, String)
            Get
                If mobjData Is Nothing Then
                    Dim strFilename As String = Device.MibWalkFile

                    mobjData = New SortedList(Of Oid, String)

                    ' The literal filename "use_property" selects the in-memory walk text, split
                    ' on line feeds with blank lines dropped.
                    If strFilename = "use_property" Then
                        'if a file isn't supplied, we use the mibwalk property
                        For Each strLine As String In MfpDevice.SimulatorWalk.Split(New String() {Chr(10)}, System.StringSplitOptions.RemoveEmptyEntries)
                            AddLine(strLine)
                        Next
                    Else
                        Dim objFile As StreamReader = System.IO.File.OpenText(strFilename)

                        Try
                            Dim strLine As String = objFile.ReadLine
                            Do While strLine IsNot Nothing
                                AddLine(strLine)

                                strLine = objFile.ReadLine
                            Loop
                        Catch
                            ' Clearing the cache on any read or parse error stops later calls from
                            ' seeing a half-filled list; the next access reloads from the start.
                            mobjData = Nothing
                            Throw
                        Finally
                            ' Closes the file on success and on failure alike.
                            objFile.Close()
                        End Try
                        objFile = Nothing
                    End If
                End If

                Return mobjData
            End Get
        End Property

        Private Sub AddLine(ByVal strLine As String)
            ' Lines with no comma are skipped as not being OID,value pairs.
            If strLine.IndexOf(",") < 0 Then Exit Sub

            Dim objOid As New Oid(strLine.Split(","c)(0))
            Dim strValue As String = strLine.Split(","c)(1)

            ' At most one quote is removed from each end, so a value in double quotes is stored
            ' without them.
            If Left(strValue, 1) = """" Then strValue = Right(strValue, strValue.Length - 1)
            If Right(strValue, 1) = """" Then strValue = Left(strValue, strValue.Length - 1)

            If objOid.IsNull = False Then
                ' When an OID appears more than once, the first line wins.
                If mobjData.ContainsKey(objOid) = False Then mobjData.Add(objOid, strValue)
            End If
        End Sub

        ''' <summary>
        ''' Exact match only; an OID not in the walk returns Nothing rather than an empty
        ''' dictionary.
        ''' </summary>
        Public Function [Get](ByVal OID As String) As Dictionary(Of Oid, AsnType)
            Dim objOID As New Oid(OID)

            If Data.ContainsKey(objOID) Then
                Dim objData As New OctetString(Data.Item(objOID))
                Dim objReturn As New Dictionary(Of Oid, AsnType)

                objReturn.Add(objOID, objData)

                Return objReturn
            Else
                Return Nothing
            End If
        End Function

        Public Function [GetNext](ByVal OID As String) As Dictionary(Of Oid, AsnType)
            Dim objOID As New Oid(OID)

            Dim objReturn As New Dictionary(Of Oid, AsnType)

            Dim bolFound As Boolean = False
            Dim objData As OctetString = Nothing
            Dim objNextOID As Oid = Nothing
            ' An empty request returns the first OID in sorted order, as at the start of a walk;
            ' with no data it falls through and returns Nothing.
            If OID = String.Empty AndAlso Data.Count > 0 Then
                'request start's at the 0 record
                objData = New OctetString(Data.Values(0))
                objNextOID = Data.Keys(0)
                bolFound = True
            Else
                For Each objIter As Oid In Data.Keys
                    If bolFound Then
                        objData = New OctetString(Data.Item(objIter))
                        objNextOID = objIter

                        Exit For
                    End If

                    ' The entry that matches the requested OID text sets the flag, and the next
                    ' key in sorted order is returned. For keys 1.3.6.1.2.1.1.1.0 and
                    ' 1.3.6.1.2.1.1.2.0, a request for the first returns the second.
                    If Left(objIter.ToString, OID.Length) = objOID.ToString Then bolFound = True
                Next
            End If

            If objNextOID IsNot Nothing AndAlso objData IsNot Nothing Then objReturn.Add(objNextOID, objData)

            ' If the match is the last key, the flag is set but nothing follows, so an empty
            ' dictionary is returned; Nothing means no key matched at all.
            If bolFound Then
                Return objReturn
            Else
                Return Nothing
            End If
        End Function

        Public Function List(ByVal OID As String) As Dictionary(Of Oid, AsnType)
            Dim objOID As New Oid(OID)

            Dim objReturn As New Dictionary(Of Oid, AsnType)

            Dim bolFound As Boolean = False
            Dim objData As OctetString = Nothing
            For Each objIter As Oid In Data.Keys
                ' Keys are sorted, so matches form one block; the loop stops at the first
                ' non-match after that block.
                If Left(objIter.ToString, OID.Length) = objOID.ToString Then
                    bolFound = True

                    objData = New OctetString(Data.Item(objIter))
                    objReturn.Add(objIter, objData)
                Else
                    If bolFound = True Then Exit For
                End If
            Next

            ' Always returns a dictionary, empty when nothing matches, unlike Get and GetNext.
            Return objReturn
        End Function

    End Class

End Namespace
