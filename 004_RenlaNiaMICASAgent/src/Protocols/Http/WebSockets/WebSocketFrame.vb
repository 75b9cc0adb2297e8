Imports System.Text

Namespace Protocols.Http.WebSockets
''' <summary>
''' Holds one WebSocket frame's final flag, opcode and text payload, and converts it to and from
''' bytes. Serialize builds an unmasked frame, as a server sends, from the UTF-8 bytes of Payload.
''' Deserialize reads a masked frame at a position in a receive buffer and unmasks text and ping
''' payloads into Payload. It reports the bytes used, or -1 when the buffer stops short, which lets
''' WebSocket keep the partial frame. The reader reuses one instance, so each call overwrites its
''' properties.
''' </summary>
Public Class WebSocketFrame

    ''' <summary>
    ''' These are header sizes for unmasked frames: 2 bytes with a 7-bit length, 4 with a 16-bit
    ''' one, 10 with a 64-bit one.
    ''' </summary>
    Public Enum FrameHeaderLength As Byte
        PAYLOAD_125 = 2
        PAYLOAD_64K = 4
        PAYLOAD_LONG = 10
    End Enum

    Public Enum OpCodes As Byte
        Continuation = 0
        Text = 1
        Binary = 2
        Close = 8
        Ping = 9
        Pong = 10
    End Enum

    Public Property IsFinalFrame As Boolean
    Public Property OpCode As OpCodes
    Public Property Payload As String

    Public Sub New()

    End Sub

    Public Sub SetupPongFrame()
        IsFinalFrame = True
        OpCode = OpCodes.Pong
    End Sub

    Public Sub SetupCloseFrame()
        IsFinalFrame = True
        OpCode = OpCodes.Close
        Payload = ""
    End Sub

    Public Function Serialize() As Byte()
        ' Return a complete frame
        Dim i As Integer = 0
        Dim objOutput() As Byte
        Dim objPayload() As Byte

        ' Payload must be set first, because a Nothing string makes GetBytes throw.
        objPayload = Encoding.UTF8.GetBytes(Payload)

        If objPayload.Length() <= 125 Then
            ' ReDim takes an upper bound, hence the -1 and +1: a 5-byte payload gives bound 6, so
            ' 7 bytes.
            ReDim objOutput((objPayload.Length() - 1) + FrameHeaderLength.PAYLOAD_125 + 1)
        ElseIf objPayload.Length() < 65536 Then
            ReDim objOutput((objPayload.Length() - 1) + FrameHeaderLength.PAYLOAD_64K + 1)
        Else
            ReDim objOutput((objPayload.Length() - 1) + FrameHeaderLength.PAYLOAD_LONG + 1)
        End If

        If IsFinalFrame Then
            ' Bit 128 is the final-frame flag and the opcode fills the low bits, so a final Text
            ' frame starts with 129.
            objOutput(i) = 128 Or OpCode
        Else
            objOutput(i) = 0 Or OpCode
        End If
        i += 1

        If objPayload.Length() <= 125 Then
            objOutput(i) = objPayload.Length()
            i += 1
        ElseIf objPayload.Length() <= 65535 Then
            ' Lengths 126 to 65535 use marker 126 and a big-endian 16-bit length, so 300 is
            ' written as 126, 1, 44.
            objOutput(i) = 126
            objOutput(i + 1) = (objPayload.Length() And (255 << 8)) >> 8
            objOutput(i + 2) = objPayload.Length() And 255
            i += 3
        Else
            objOutput(i) = 127
            objOutput(i + 1) = (objPayload.Length() And (CLng(255) << 56)) >> 56
            objOutput(i + 2) = (objPayload.Length() And (CLng(255) << 48)) >> 48
            objOutput(i + 3) = (objPayload.Length() And (CLng(255) << 40)) >> 40
            objOutput(i + 4) = (objPayload.Length() And (CLng(255) << 32)) >> 32
            objOutput(i + 5) = (objPayload.Length() And (CLng(255) << 24)) >> 24
            objOutput(i + 6) = (objPayload.Length() And (255 << 16)) >> 16
            objOutput(i + 7) = (objPayload.Length() And (255 << 8)) >> 8
            objOutput(i + 8) = objPayload.Length() And 255
            i += 9
        End If

        Array.Copy(objPayload, 0, objOutput, i, objPayload.Length())

        Return objOutput
    End Function

    ''' <summary>
    ''' StartPosition indexes objInput, and Length is the end index of valid data, not a count. The
    ''' result counts the frame's bytes, or is -1 if the data ends first.
    ''' </summary>
    Public Function Deserialize(ByVal objInput() As Byte, ByVal StartPosition As Integer, ByVal Length As Integer) As Integer
        Dim intLoop As Integer

        Dim intPayloadLength As Integer
        Dim objMaskKey(3) As Byte
        Dim objData(3) As Byte
        Dim intBytesToCopy As Integer

        Dim intPointer As Integer

        intPointer = StartPosition

        If objInput Is Nothing OrElse StartPosition < 0 OrElse Length > objInput.Length() OrElse intPointer + 2 > Length Then
            Return -1
        End If

        IsFinalFrame = (objInput(intPointer) And 128) = 128
        OpCode = objInput(intPointer) And 15

        intPointer += 1

        ' The mask bit is dropped, and a 4-byte mask key is always read after the length, so only
        ' masked frames, as clients send them, decode correctly.
        Dim intLengthIndicator As Integer = objInput(intPointer) And 127

        If intLengthIndicator >= 0 AndAlso intLengthIndicator <= 125 Then
            intPayloadLength = objInput(intPointer) And 127
            intPointer += 1
        ElseIf intLengthIndicator = 126 Then
            If intPointer + 3 > Length Then
                Return -1
            End If
            intPayloadLength = ((CInt(objInput(intPointer + 1)) << 8) + (objInput(intPointer + 2)))
            intPointer += 3
        ElseIf intLengthIndicator = 127 Then
            ' In WebSocket.Start this exception ends the connection.
            Throw New NotSupportedException("Payload length over 64k not supported")
        End If

        If intPointer + 4 > Length Then
            Return -1
        End If

        objMaskKey(0) = objInput(intPointer)
        objMaskKey(1) = objInput(intPointer + 1)
        objMaskKey(2) = objInput(intPointer + 2)
        objMaskKey(3) = objInput(intPointer + 3)

        intPointer += 4

        Select Case OpCode
            Case OpCodes.Text, OpCodes.Ping

                Dim objString As New StringBuilder()
                ' One decoder is kept across blocks, so a UTF-8 character split between two 4-byte
                ' blocks still decodes.
                Dim objDecoder As Decoder = Encoding.UTF8.GetDecoder()

                If intPayloadLength > 0 AndAlso (intPointer + intPayloadLength) <= Length Then
                    ' Steps of four pair each byte with the mask key byte at the same offset. When
                    ' the length is a multiple of four, the final block copies nothing.
                    For intStartBlock As Integer = intPointer To intPointer + intPayloadLength Step 4
                        intBytesToCopy = 4
                        For intLoop = 0 To 4 - 1
                            If (intStartBlock + intLoop < intPointer + intPayloadLength) Then
                                objData(intLoop) = objInput(intStartBlock + intLoop) Xor objMaskKey(intLoop)
                            Else
                                objData(intLoop) = 0
                                intBytesToCopy = intLoop
                                Exit For
                            End If
                        Next

                        Dim objChars(objDecoder.GetCharCount(objData, 0, intBytesToCopy) - 1) As Char
                        objDecoder.GetChars(objData, 0, intBytesToCopy, objChars, 0)
                        objString.Append(objChars)
                    Next
                End If

                Payload = objString.ToString()

                If (intPointer + intPayloadLength) > Length Then
                    Return -1
                Else
                    ' Example: a 5-byte text frame at StartPosition 0 uses 2 + 4 + 5 = 11 bytes.
                    Return intPointer + intPayloadLength - StartPosition
                End If

            Case Else
                ' Other frames, such as close, are not read, but their payload is skipped.
                If (intPointer + intPayloadLength) > Length Then
                    Return -1
                End If
                ' For these opcodes Payload keeps its value from the previous frame.
                intPointer += intPayloadLength

        End Select

        Return intPointer - StartPosition
    End Function

End Class
End Namespace
