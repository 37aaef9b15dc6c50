' Stand-in for the GPS speed-camera detector, which can't be had here. It speaks the device's side of the
' serial protocol that formSP30.vb speaks, on its standard input and output, which socat joins to a pty
' whose link (/dev/ttyUSB<n>) SP30 opens as a COM port.
' Arguments: its 8-character name (4th character 'T': an updatable device), its firmware version as
' 4 hex digits, and the file into which it writes the firmware image that an update sends it.
Module GpsDevice
    Private ReadOnly Input As Stream = Console.OpenStandardInput()
    Private ReadOnly Output As Stream = Console.OpenStandardOutput()

    Private Function ReadBytes(ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        For i As Integer = 0 To count - 1
            Dim b As Integer = Input.ReadByte()
            If b < 0 Then End
            data(i) = b
        Next
        Return data
    End Function

    Private Sub Send(ByVal ParamArray data() As Byte)
        Output.Write(data, 0, data.Length)
        Output.Flush()
    End Sub

    Sub Main(ByVal args() As String)
        Dim name() As Byte = Text.Encoding.ASCII.GetBytes(args(0))
        Dim versionHigh As Byte = Convert.ToByte(args(1).Substring(0, 2), 16)
        Dim versionLow As Byte = Convert.ToByte(args(1).Substring(2, 2), 16)
        Dim challenges As New Random()
        Do
            Select Case ReadBytes(1)(0)
                Case &H1B ' ESC 'P': confirm
                    If ReadBytes(1)(0) = &H50 Then Send(&H2E)
                Case &H4D ' 'M': the name, each byte + 128, then the version
                    Send(name.Select(Function(b) CByte(b + 128)).Concat({versionHigh, versionLow}).ToArray())
                Case &H48 ' 'H': the ICODE
                    Send(name.Take(6).ToArray())
                Case &H47 ' 'G': the 12-byte header, then header(11) + 3 packets of 256 bytes
                    Dim header() As Byte = ReadBytes(12)
                    Using image As New FileStream(args(2), FileMode.Create)
                        For packet As Integer = 1 To header(11) + 3
                            Send(&HC7)
                            Do
                                Dim data() As Byte = ReadBytes(256)
                                Send(data.Sum(Function(b) CInt(b)) Mod 256)
                                If ReadBytes(1)(0) = &HB2 Then
                                    image.Write(data, 0, 256)
                                    image.Flush()
                                    Exit Do
                                End If
                            Loop ' 'N': the same packet again
                        Next
                    End Using
                Case Else ' the 17-byte parameter read, a challenge after the 11th and the 17th byte
                    ReadBytes(10)
                    Send(challenges.Next(256))
                    ReadBytes(1 + 6)
                    Send(challenges.Next(256))
                    ReadBytes(1)
                    Dim answer(31) As Byte
                    Array.Copy(name, answer, 8)
                    answer(23) = versionLow
                    answer(24) = versionHigh
                    Send(answer)
            End Select
        Loop
    End Sub
End Module
