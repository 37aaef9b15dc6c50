Imports System
Imports System.IO
Imports System.Net
Imports System.IO.Ports

Public Class formSP30

    ''' <summary>
    ''' One serial port object is shared by every instance of the form. It is created and set to
    ''' 9600 baud, 8 data bits, no parity and one stop bit in formSP30_Load, and every method that
    ''' talks to the device reuses it.
    ''' </summary>
    Private Shared _RS232 As SerialPort
    Private fPortOpen As Boolean   '是否已開啟通訊埠
    ''' <summary>
    ''' Set to True only after a find button has read and accepted a device. While it is True,
    ''' ConfirmOnePort uses the port as it is and does not rename or reopen it. btnUPDATE_Click sets
    ''' it back to False in its Finally block, whatever the result.
    ''' </summary>
    Private fFindDevice As Boolean 'GPS是否搜尋到
    Private fSystemChecked As Boolean
    Private bDebug As Boolean   '是否除錯中
    Private bWeb As Boolean

    Private it As Integer '整數計數器
    Private PortNumber As Integer 'COM 號數
    Private PortNumber_prev As Integer 'COM prev 號數
    Private Page10 As Integer  '設定的Page10
    Private Page5 As Integer  '設定的Page5
    Private RunCount As Integer

    ''' <summary>
    ''' Device firmware version as a 16-bit number (high byte × 256 + low byte). Set by
    ''' ConfirmOnePort or by a successful find.
    ''' </summary>
    Private FlashVersionCPU As Integer
    Private FlashVersionWeb As Integer
    ''' <summary>
    ''' Built from the first two bytes of the version file, high byte first. Only its high byte is
    ''' compared against UpdaterVersionI.
    ''' </summary>
    Private UpdaterVersionWeb As Integer  '下載的Updater號碼
    Private UpdaterVersionI As Integer '更新程式之Version

    Private strFlashVersionCPU As String
    Private strFlashVersionWeb As String
    Private strICODE As String   ' 手機名稱

    Private strModelName As String
    Private strBaseAddress As String 'Web, file 位置
    ''' <summary>
    ''' Holds 33 bytes. ConfirmOnePort fills the first 10 (model bytes 0–7, version in 8–9).
    ''' ReadParameter fills 32 (model bytes 0–7, version in 23–24, low byte first). The two layouts
    ''' differ, so the offsets must match whichever method filled the buffer last.
    ''' </summary>
    Private ReadBuffer() As Byte = New Byte(32) {}  ' 讀取傳回兩個buffer
    Private myWebClient As New System.Net.WebClient

    ' RSE Table
    Private ByteRSETbl() As Byte = New Byte(16) {}
    ''' <summary>
    ''' ReadParameter indexes this 256-entry table with a byte it receives from the device. Any
    ''' received value from 0 to 255 therefore has an entry. ByteRSETbl's 17 entries are sent one by
    ''' one as indices 0 to 16.
    ''' </summary>
    Private Quiz_TBL() As Byte = New Byte(255) {}

    ''' <summary>
    ''' Formats a byte as exactly two uppercase hex digits, high nibble first. For example, 0xA7
    ''' (167) gives Hi = Fix(167/16) = 10 → "A" and Lo = 167 − 160 = 7 → "7", so the result is "A7".
    ''' Bytes below 16 keep their leading zero, e.g. 5 → "05".
    ''' </summary>
    Public Function ByteToString(ByVal b1 As Byte) As String
        ByteToString = ""

        Dim Hi As Integer = Fix(b1 / 16)
        ByteToString += NibbleToString(Hi)
        Dim Lo As Integer = b1 - Hi * 16
        ByteToString += NibbleToString(Lo)

    End Function

    ''' <summary>
    ''' Maps 0–15 to one hex digit. Any other value matches no Case, so the function returns
    ''' Nothing. ByteToString only ever passes values in range.
    ''' </summary>
    Public Function NibbleToString(ByVal n1 As Byte) As String
        Select Case (n1)
            Case &H0
                NibbleToString = "0"
            Case &H1
                NibbleToString = "1"
            Case &H2
                NibbleToString = "2"
            Case &H3
                NibbleToString = "3"
            Case &H4
                NibbleToString = "4"
            Case &H5
                NibbleToString = "5"
            Case &H6
                NibbleToString = "6"
            Case &H7
                NibbleToString = "7"
            Case &H8
                NibbleToString = "8"
            Case &H9
                NibbleToString = "9"
            Case &HA
                NibbleToString = "A"
            Case &HB
                NibbleToString = "B"
            Case &HC
                NibbleToString = "C"
            Case &HD
                NibbleToString = "D"
            Case &HE
                NibbleToString = "E"
            Case &HF
                NibbleToString = "F"
        End Select
    End Function

    ''' <summary>
    ''' Fills cbbCOM with the serial port names the system reports and selects the first one. It
    ''' returns the index of the last port, not the count. So −1 means no ports and 0 means one
    ''' port, which is why the caller shows portn + 1.
    ''' </summary>
    Public Function FindPort() As Integer
        Dim portnum(15) As String
        Dim n As Integer
        n = -1
        Dim i As Integer
        Dim newPort As String
        For Each newPort In System.IO.Ports.SerialPort.GetPortNames()
            n = n + 1
            ' ReDim Preserve resizes the array to exactly n+1 entries while keeping earlier names.
            ' It therefore works with any number of ports, not just the 16 the array was declared
            ' with.
            ReDim Preserve portnum(n)
            portnum(n) = newPort
        Next
        If n <> -1 Then
            cbbCOM.Items.Clear()
            For i = 0 To n
                cbbCOM.Items.Add(portnum(i))
            Next
            cbbCOM.Text = portnum(0)
        Else
            cbbCOM.Text = "沒有COM"
        End If
        FindPort = n
    End Function

    ''' <summary>
    ''' Handshake with the device on the given port, then reads its model name and firmware version
    ''' into the labels and fields. Every step has a 2-second limit. Any timeout, wrong reply or
    ''' serial exception ends up in the Catch and returns False, so the caller only needs to check
    ''' the result.
    ''' </summary>
    Private Function ConfirmOnePort(ByVal sPortName As String) As Boolean
        Dim bb(0) As Byte
        ConfirmOnePort = False
        Try
            ' After a successful find, the port is already open with the right name. Assigning
            ' PortName to an open SerialPort throws, so this step is skipped.
            If (Not fFindDevice) Then
                _RS232.PortName = sPortName
                If Not _RS232.IsOpen Then
                    _RS232.Open()
                End If
            End If

            bb(0) = &H1B
            _RS232.Write(bb, 0, 1)
            bb(0) = &H50
            _RS232.Write(bb, 0, 1)
            Dim s4 As String
            ' Timer counts seconds since midnight, so a wait that crosses midnight would look
            ' negative. Adding 86400 corrects it. For example, t1 = 86399.5 and t2 = 0.7 becomes
            ' 86400.7, an elapsed time of 1.2 s.
            Dim t1 As Single = Timer
            Dim t2 As Single
            Do
                t2 = Timer
                If t2 < t1 Then
                    t2 = t2 + 86400.0#
                End If
                If (t2 - t1) > 2.0# Then
                    MessageBox.Show(Me, "確認GPS時,無回應!", "COP1",
                       MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Throw New Exception
                End If
                Application.DoEvents()
            Loop While _RS232.BytesToRead <> 1
            bb(0) = _RS232.ReadByte()
            ' The single reply byte must equal &H2E. Anything else is treated as no device on this
            ' port.
            If bb(0) <> &H2E Then
                MessageBox.Show(Me, "確認GPS時,無回應!", "COP2",
                      MessageBoxButtons.OK, MessageBoxIcon.Error)
                Throw New Exception
            End If
            bb(0) = &H4D
            _RS232.Write(bb, 0, 1)
            s4 = ""
            t1 = Timer
            Do
                t2 = Timer
                If t2 < t1 Then
                    t2 = t2 + 86400.0#
                End If
                If (t2 - t1) > 2.0# Then
                    MessageBox.Show(Me, "確認GPS時,無回應!", "COP3",
                          MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Throw New Exception
                End If
                Application.DoEvents()
            Loop While _RS232.BytesToRead <> 10
            _RS232.Read(ReadBuffer, 0, 10)
            s4 = ""
            Dim it As Integer
            For it = 0 To 7 Step 1
                ' Each model byte arrives with 128 added, so 128 is subtracted before converting
                ' it to a character. The label then shows characters 4 to 8 of the resulting
                ' string.
                s4 = s4 + Chr(ReadBuffer(it) - 128)
            Next
            lblModelName.Text = Mid(s4, 4, 5)
            strModelName = s4
            s4 = ""
            For it = 8 To 9 Step 1
                s4 = s4 + ByteToString(ReadBuffer(it))
            Next
            ' Version bytes 8 and 9 are high then low. For example, 0x01 and 0x2A give 256 + 42 =
            ' 298 and the text "012A".
            FlashVersionCPU = 256 * ReadBuffer(8) + ReadBuffer(9)
            lblFullVersion.Text = s4
            strFlashVersionCPU = "[ " + s4 + " ]"

            ConfirmOnePort = True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the 17 bytes of ByteRSETbl, answering a one-byte challenge after the 11th (index 10)
    ''' and 17th (index 16) bytes. It then waits for exactly 32 bytes in ReadBuffer. Any timeout or
    ''' serial exception, including writing to a port that failed to open, returns False.
    ''' </summary>
    Public Function ReadParameter() As Boolean
        'Page 4
        Dim bb(0) As Byte
        Dim i1 As Byte
        Try
            Dim i2 As Integer
            i2 = 0
            While i2 <= 16 ' 0~16
                bb(0) = ByteRSETbl(i2)
                _RS232.Write(bb, 0, 1)
                ' After these two positions the device sends one byte. The reply written back is
                ' Quiz_TBL at that byte's value.
                If i2 = 10 Or i2 = 16 Then
                    Dim t1 As Single = Timer
                    Dim t2 As Single
                    Do
                        t2 = Timer
                        If t2 < t1 Then
                            t2 = t2 + 86400.0#
                        End If
                        If (t2 - t1) > 2.0# Then
                            Throw New Exception
                        End If
                        Application.DoEvents()
                    Loop While _RS232.BytesToRead <> 1
                    i1 = _RS232.ReadByte()
                    bb(0) = Quiz_TBL(i1)
                    _RS232.Write(bb, 0, 1)
                End If
                i2 = i2 + 1
            End While

            Dim s2 As Single = Timer
            Dim s3 As Single
            Do
                s3 = Timer
                If s3 < s2 Then
                    s3 = s3 + 86400.0#
                End If
                If (s3 - s2) > 2.0# Then
                    Throw New Exception
                End If
                Application.DoEvents()
            Loop While _RS232.BytesToRead <> 32

            _RS232.Read(ReadBuffer, 0, 32)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Centres the form and sets the button captions. It configures the shared serial port, picks
    ''' web or local file mode, and lists the COM ports. Searching and updating are enabled only
    ''' when at least one port exists.
    ''' </summary>
    Private Sub formSP30_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Left = 0.5 * (My.Computer.Screen.WorkingArea.Width - Width)
        Top = 0.5 * (My.Computer.Screen.WorkingArea.Height - Height)
        btnSpecifyFindPort.Text = "單一搜尋"
        btnAutoFindPort.Text = "全部搜尋"
        btnUPDATE.Text = "更    新"
        btnEND.Text = "退    出"

        GroupBox1.Text = "(1) 搜尋 COM 埠, GPS"

        GroupBox2.Text = "(2) 使用選定的COM埠,執行GPS更新"
        ' The port is created here with no name. The find buttons or ConfirmOnePort assign the
        ' name before opening it.
        _RS232 = New SerialPort
        _RS232.BaudRate = 9600
        _RS232.DataBits = 8
        _RS232.StopBits = StopBits.One
        _RS232.Parity = Parity.None
        _RS232.Handshake = Handshake.None

        btnUPDATE.ForeColor = Color.Blue
        btnUPDATE.Visible = True
        btnEND.Visible = True
        Label1.Visible = True
        cbbCOM.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 10
        ProgressBar1.Value = 0
        Label1.Enabled = True
        btnEND.Enabled = True

        bWeb = True
        ' Updater version 1.02 as two bytes. ReadVersionWeb compares only the high byte (1) with
        ' the server's.
        UpdaterVersionI = &H102
        fFindDevice = False

        If bWeb Then
            strBaseAddress = "Http://updates.example/GSP/"
        Else
            strBaseAddress = "D:\GPST_TW\OUT\"
            RunCount = RunCount + 1
            Label1.Text = RunCount
        End If

        Dim portn As Integer
        ' FindPort returns −1 when there are no ports. That case disables every button except exit
        ' and asks the user to connect the GPS first.
        portn = FindPort()
        If portn <> -1 Then
            cbbCOM.Enabled = True
            ProgressBar1.Visible = True
            btnUPDATE.Enabled = True
            btnAutoFindPort.Enabled = True
            btnSpecifyFindPort.Enabled = True
            Label1.Text = "偵測到共 " + (portn + 1).ToString + " 個 COM 埠."
        Else
            cbbCOM.Enabled = True
            ProgressBar1.Visible = False
            btnUPDATE.Enabled = False
            btnAutoFindPort.Enabled = False
            btnSpecifyFindPort.Enabled = False
            Label1.Text = "請先以USB連接GPS,待系統確認後,再執行此程式."
        End If

    End Sub

    ''' <summary>
    ''' Tests only the port currently typed or selected in cbbCOM. On success it leaves the port
    ''' open and sets fFindDevice, so the later update reuses this open connection.
    ''' </summary>
    Private Sub btnSpecifyFindPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSpecifyFindPort.Click
        fFindDevice = False
        _RS232.Close()
        _RS232.PortName = cbbCOM.Text
        ' An open failure is ignored here. ReadParameter then fails on its first write and returns
        ' False, which reports the port as having no device.
        Try
            If Not _RS232.IsOpen Then
                _RS232.Open()
            End If
        Catch ex As Exception
        End Try
        ' Both conditions must hold: the 32-byte reply arrived, and its fourth byte is the letter
        ' T.
        If ReadParameter() And (Chr(ReadBuffer(3)) = "T") Then
            Dim s4 As String
            Dim it As Integer

            s4 = ""
            For it = 0 To 7 Step 1
                s4 = s4 + Chr(ReadBuffer(it))
            Next
            lblModelName.Text = Mid(s4, 4, 5)
            strModelName = s4

            s4 = ""
            ' Step −1 builds the text from byte 24 and then byte 23, so the high byte comes first.
            ' For example, bytes 23 = 0x2A and 24 = 0x01 give "012A" and 256 × 1 + 42 = 298.
            For it = 24 To 23 Step -1
                s4 = s4 + ByteToString(ReadBuffer(it))
            Next

            Label1.Text = "偵測了 " + cbbCOM.Text + " ,發現可更新裝置."

            FlashVersionCPU = 256 * ReadBuffer(24) + ReadBuffer(23)
            lblFullVersion.Text = s4

            strFlashVersionCPU = "[ " + s4 + " ]"

            fFindDevice = True

        Else
            Label1.Text = "偵測了 " + cbbCOM.Text + " ,未發現可更新裝置."
            _RS232.Close()
        End If
    End Sub

    ''' <summary>
    ''' Tries each listed port in order and stops at the first one that passes the same check as the
    ''' single search. Ports that fail are closed before the next is tried, so the shared port can
    ''' be renamed.
    ''' </summary>
    Private Sub btnAutoFindPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoFindPort.Click
        fFindDevice = False
        _RS232.Close()
        Dim ni As Integer
        ' If no port matches, the loop runs to completion and leaves ni equal to the item count,
        ' which is the number shown in the message below. If a port matches, Exit For leaves ni at
        ' that port's index.
        For ni = 0 To cbbCOM.Items.Count - 1 Step 1
            cbbCOM.Text = cbbCOM.Items(ni)
            _RS232.PortName = cbbCOM.Text
            Try
                If Not _RS232.IsOpen Then
                    _RS232.Open()
                End If
            Catch ex As Exception
            End Try
            If ReadParameter() And (Chr(ReadBuffer(3)) = "T") Then
                Dim s4 As String
                Dim it As Integer

                s4 = ""
                For it = 0 To 7 Step 1
                    s4 = s4 + Chr(ReadBuffer(it))
                Next
                lblModelName.Text = Mid(s4, 4, 5)
                strModelName = s4

                s4 = ""
                For it = 24 To 23 Step -1
                    s4 = s4 + ByteToString(ReadBuffer(it))
                Next

                FlashVersionCPU = 256 * ReadBuffer(24) + ReadBuffer(23)
                lblFullVersion.Text = s4
                strFlashVersionCPU = "[ " + s4 + " ]"

                fFindDevice = True
                Exit For
            Else
                Label1.Text = "偵測了 " + cbbCOM.Text + " ,未發現可更新裝置."
                _RS232.Close()
            End If
        Next

        If fFindDevice Then
            Label1.Text = "偵測了 " + cbbCOM.Text + " ,發現可更新裝置."
        Else
            Label1.Text = "共偵測了 " + ni.ToString + " 個COM埠,未發現可更新裝置."
        End If
    End Sub

    Private Function TryOnePort(ByVal sPortName As String) As Boolean
        TryOnePort = False
        _RS232.PortName = sPortName

        ' Unlike the button handlers, an open failure here is not caught and passes to the caller.
        If Not _RS232.IsOpen Then
            _RS232.Open()
        End If
        If ReadParameter() And (Chr(ReadBuffer(3)) = "T") Then
            Dim s4 As String
            Dim it As Integer

            s4 = ""
            For it = 0 To 7 Step 1
                s4 = s4 + Chr(ReadBuffer(it))
            Next
            lblModelName.Text = Mid(s4, 4, 5)
            strModelName = s4

            s4 = ""
            For it = 24 To 23 Step -1
                s4 = s4 + ByteToString(ReadBuffer(it))
            Next

            FlashVersionCPU = 256 * ReadBuffer(24) + ReadBuffer(23)
            lblFullVersion.Text = s4
            strFlashVersionCPU = "[ " + s4 + " ]"

            TryOnePort = True
        Else
            _RS232.Close()
        End If

    End Function

    ''' <summary>
    ''' In web mode, tries to open the server root and returns False with a message if that throws.
    ''' In local file mode it always returns True.
    ''' </summary>
    Private Function CheckInternet() As Boolean
        If bWeb Then
            CheckInternet = False
            Try
                Dim s2 As Stream = myWebClient.OpenRead("http://updates.example")
                s2.Close()
            Catch ex As Exception
                MessageBox.Show(Me, "請連線之後重試!", "<1>連接更新伺服器失敗",
                     MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End Try
            CheckInternet = True
        Else
            CheckInternet = True
        End If

    End Function

    ''' <summary>
    ''' Reads the four-byte version file from the web or from disk. Bytes 0–1 are the required
    ''' updater version, and bytes 2–3 are the available firmware version, both high byte first. It
    ''' returns False and shows a message if the updater is too old or reading fails.
    ''' </summary>
    Public Function ReadVersionWeb(ByVal strAddress As String) As Boolean
        ReadVersionWeb = False
        Dim s1 As Stream = Nothing
        Try
            If bWeb Then
                s1 = myWebClient.OpenRead(strAddress)
            Else
                s1 = New System.IO.FileStream(strAddress, FileMode.Open, FileAccess.Read)
            End If

            Dim s2 As New BinaryReader(s1)

            UpdaterVersionWeb = 256 * s2.ReadByte()
            UpdaterVersionWeb = UpdaterVersionWeb + s2.ReadByte()
            ' Only the major byte matters. For example, a server value of 0x0201 gives 2, which is
            ' greater than 0x0102 \ 256 = 1, so the user is told to get a newer updater. 0x0105
            ' gives 1 and is accepted.
            If (UpdaterVersionWeb \ 256) > (UpdaterVersionI \ 256) Then
                myWebClient.Dispose()
                s1.Close()
                MessageBox.Show(Me, "請下載最新版的更新程式!", "<3A>更新程式已過時",
                     MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Function
            End If

            Dim j1 As Integer
            j1 = s2.ReadByte()
            FlashVersionWeb = 256 * j1
            ' The result looks like "[ 0312 ]". btnUPDATE_Click later takes Mid(..., 3, 4) of it,
            ' the four hex digits, to build a local folder name.
            strFlashVersionWeb = "[ " + ByteToString(j1)

            j1 = s2.ReadByte()
            FlashVersionWeb = FlashVersionWeb + j1
            strFlashVersionWeb = strFlashVersionWeb + ByteToString(j1) + " ]"

            s1.Close()
            s2.Close()

            ReadVersionWeb = True
        Catch ex As Exception
            If s1 IsNot Nothing Then s1.Close()
            myWebClient.Dispose()
            Dim str As String
            str = "無法連接伺服器,"
            str = str + vbCrLf
            str = str + "請稍後重試!"
            MessageBox.Show(Me, str, "<3B>下載更新資訊失敗",
                     MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Function

    ''' <summary>
    ''' Loads the firmware image and then sends it block by block over the serial port. A header of
    ''' 12 bytes is read first, then a data area whose size comes from the header's last byte.
    ''' Returns True only when every block has been acknowledged.
    ''' </summary>
    Private Function DoUpdate(ByVal strAddress As String) As Boolean
        Dim bb(0) As Byte
        Dim bb1 As Byte  '用來讀取Response
        Dim DataBuffer() As Byte
        Dim HeaderBuffer(11) As Byte
        Dim pac As Integer
        DoUpdate = False

        Dim s1 As Stream = Nothing
        Try
            Dim s2 As BinaryReader
            If bWeb Then  '下載更新檔
                s1 = myWebClient.OpenRead(strAddress)
                s2 = New BinaryReader(s1)
            Else
                s1 = New System.IO.FileStream(strAddress, FileMode.Open, FileAccess.Read)
                s2 = New BinaryReader(s1)
            End If
            Dim index As Long
            index = 0

            ' Reads header bytes 0 to 11. The loop stops once index reaches 12.
            Do
                HeaderBuffer(index) = s2.ReadByte()
                index = index + 1
            Loop Until index > 11
            ' The block count comes from the last header byte plus 2. For example, a header byte
            ' of 3 gives pac = 5, so DataLength = 256 × 6 = 1536 bytes, sent as 6 blocks numbered
            ' j1 = 0 to 5.
            pac = HeaderBuffer(11) + 2
            Dim DataLength As Long
            DataLength = 256 * (pac + 1)

            ' ReDim with DataLength as the upper bound gives DataLength + 1 slots. The loop below
            ' fills indices 0 to DataLength − 1 from the stream. A short stream throws
            ' EndOfStreamException, which lands in the Catch.
            ReDim DataBuffer(DataLength)
            For index = 0 To DataLength - 1 Step 1
                DataBuffer(index) = s2.ReadByte()
            Next

            s2.Close()
            s1.Close()

        Catch ex As Exception
            If s1 IsNot Nothing Then s1.Close()
            MessageBox.Show(Me, "請檢查接線後重試!", "<6>下載更新資料失敗",
                     MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try

        Try
            bb(0) = &H48 ' 'H'
            ' Sending H asks the device for a 6-byte identifier. The reply must arrive within 4
            ' seconds.
            _RS232.Write(bb, 0, 1)    '發出命令 H

            Dim t1 As Single = Timer
            Dim t2 As Single

            Do
                t2 = Timer
                If t2 < t1 Then
                    t2 = t2 + 86400.0#
                End If
                If (t2 - t1) > 4.0# Then
                    MessageBox.Show(Me, "請檢查接線後重試!", "<6A>RS32 逾時",
                         MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Throw New Exception
                End If
                Application.DoEvents()
            Loop While _RS232.BytesToRead <> 6
            Dim bb3(5) As Byte  ' 回傳的ICODE
            _RS232.Read(bb3, 0, 6)
            Dim s4 As String
            s4 = ""
            Dim i As Integer
            For i = 0 To 5 Step 1
                Dim n As Integer
                ' Converts each identifier byte to two uppercase hex characters. Adding &H37 maps
                ' 10–15 to 'A'–'F', and adding &H30 maps 0–9 to '0'–'9'. For example, 0x3C becomes
                ' "3C".
                n = Fix(bb3(i) / 16)

                If n > 9 Then
                    s4 = s4 + Chr(n + &H37)
                Else
                    s4 = s4 + Chr(n + &H30)
                End If

                n = bb3(i) - 16 * n
                If n > 9 Then
                    s4 = s4 + Chr(n + &H37)
                Else
                    s4 = s4 + Chr(n + &H30)
                End If
            Next
            strICODE = s4

            bb(0) = &H47   ' 送出 G
            _RS232.Write(bb, 0, 1)

            ' The 12 header bytes follow the G command directly, so the device learns the header
            ' before any data block.
            _RS232.Write(HeaderBuffer, 0, 12) 'content of command G ( Lyric)

            ProgressBar1.Visible = True
            ProgressBar1.Minimum = 0
            ' The progress bar has one step per block, pac + 1 in total, and advances once after
            ' each acknowledged block.
            ProgressBar1.Maximum = pac + 1
            ProgressBar1.Value = 0

            'trans date
            Dim address As Long
            address = 0
            Dim j1 As Integer
            ' Before each block the device must send &HC7. A timeout or any other byte aborts the
            ' whole transfer.
            For j1 = 0 To pac Step 1
                t1 = Timer
                Do ' 等到有一個
                    t2 = Timer
                    If t2 < t1 Then
                        t2 = t2 + 86400.0#
                    End If
                    If (t2 - t1) > 2.0# Then
                        MessageBox.Show(Me, "請檢查接線後重試!", "<6B>RS32 逾時",
                                 MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Throw New Exception
                    End If
                    Application.DoEvents()
                Loop While _RS232.BytesToRead <> 1

                bb1 = _RS232.ReadByte() ' 讀取1個 Byte 資料
                If (bb1 <> &HC7) Then
                    MessageBox.Show(Me, "請檢查接線後重試!", "<6C>RS232傳輸錯誤",
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Throw New Exception
                End If

                Dim rr As Integer
                ' Up to 11 attempts per block (rr = 0 to 10). Each attempt sends 256 bytes
                ' starting at address and waits for the device's one-byte checksum.
                For rr = 0 To 10 Step 1
                    Dim bcc As Integer
                    bcc = 0 ' 檢查碼 CheckSum
                    For i = 0 To 255 Step 1 ' 送出 256 個 Byte
                        bb(0) = DataBuffer(address) ' 資料從第一個開始送
                        _RS232.Write(bb, 0, 1)    ' 一個一個 Byte 送出

                        ' Checksum is the sum of the block's bytes modulo 256. For example, bytes
                        ' totalling 300 give 44. Subtracting once is enough because bcc stays
                        ' below 256 before each addition.
                        bcc = bcc + DataBuffer(address) ' 檢查碼 
                        If bcc >= 256 Then
                            bcc = bcc - 256
                        End If
                        address = address + 1
                    Next

                    t1 = Timer
                    Do '等待 Checksum 回傳
                        t2 = Timer
                        If t2 < t1 Then
                            t2 = t2 + 86400.0#
                        End If
                        If (t2 - t1) > 2.0# Then
                            MessageBox.Show(Me, "請檢查接線後重試!", "<6D>RS32 逾時",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Throw New Exception
                        End If
                        Application.DoEvents()
                    Loop While _RS232.BytesToRead <> 1

                    bb1 = _RS232.ReadByte()
                    ' A matching checksum leaves the retry loop with address already pointing at
                    ' the next block.
                    If bb1 = bcc Then '檢查正確
                        Exit For '表示沒有錯誤，離開本次回圈
                    End If

                    ' This test comes before the NAK, so the 11th failure aborts instead of asking
                    ' for a 12th resend.
                    If rr >= 10 Then  '第 11次 (0 ~ 10) 失敗後，就結束程式 
                        MessageBox.Show(Me, "請檢查接線後重試!", "<6E>RS232傳輸錯誤",
                              MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Throw New Exception
                    End If

                    bb(0) = &H4E ' Nack Code &H4EH傳輸有錯誤,要請再傳一次
                    _RS232.Write(bb, 0, 1)
                    ' Rewinding by one block resends exactly the 256 bytes that just failed.
                    address = address - 256 ' 所以重新從上一次的 Address開始
                Next

                ' &HB2 is written after every accepted block, before the next block's &HC7 is
                ' awaited.
                bb(0) = &HB2  ' 正確... 結束本 Byte 傳輸
                _RS232.Write(bb, 0, 1)

                ProgressBar1.Value = ProgressBar1.Value + 1
            Next

            Label1.Text = "=== 完成更新 ! ==="

            DoUpdate = True
        Catch ex As IOException
            ' Serial I/O errors get their own message. Other exceptions were already reported
            ' where they were thrown, so they are swallowed. Both cases return False.
            MessageBox.Show(Me, "請檢查接線後重試!", "<6F>RS232傳輸錯誤",
                   MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Runs the update steps in order: check the connection, confirm the device on the selected
    ''' port, read the version file, ask the user, then flash. Any step that fails throws, which
    ''' closes the port. The Finally block always re-enables the controls and clears fFindDevice.
    ''' </summary>
    Private Sub btnUPDATE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUPDATE.Click
        btnUPDATE.Enabled = False
        cbbCOM.Visible = True
        btnEND.Enabled = False
        Label1.Visible = True
        cbbCOM.Enabled = False
        btnAutoFindPort.Enabled = False
        btnSpecifyFindPort.Enabled = False
        Try
            Dim s1 As String
            Dim sWebAddress As String
            '----------------------------------------------------------------------------------- check internet 
            Try
                s1 = "<1> 偵測網際網路與伺服器連線,請稍待..."
                Label1.Text = s1
                ' Label1.Text was just set to s1, so the loop body runs once. That single DoEvents
                ' call lets the label repaint before the blocking work starts.
                Do
                    Application.DoEvents()
                Loop While Label1.Text <> s1
                If Not CheckInternet() Then
                    Throw New Exception
                End If

                '----------------------------------------------------------------------------------- confirm (to the end port)
                s1 = "<2> " + cbbCOM.Text + " : 連線到GPS測速器,請稍待..."
                Label1.Text = s1
                Do
                    Application.DoEvents()
                Loop While Label1.Text <> s1

                ' Fills strModelName and strFlashVersionCPU. The file paths below take characters
                ' 4 to 8 of strModelName, so this step must come before them.
                If Not ConfirmOnePort(cbbCOM.Text) Then
                    Throw New Exception
                End If

                '----------------------------------------------------------------------------------- Download Info File
                s1 = "<3> 下載更新資訊,請稍待..."
                Label1.Text = s1
                Do
                    Application.DoEvents()
                Loop While Label1.Text <> s1

                If bWeb Then
                    ' The version file name is "VTV" plus characters 4 to 8 of the model string,
                    ' placed under the VTNV folder of the base address.
                    sWebAddress = strBaseAddress + "VTNV/VTV" + Mid(strModelName, 4, 5) + ".bin"
                Else
                    sWebAddress = strBaseAddress + Mid(strModelName, 4, 5) + "\TestWeb\VTV" + Mid(strModelName, 4, 5) + ".bin"
                End If

                ' Shows the current version and the version on offer, and stops without flashing
                ' if the user answers No.
                If ReadVersionWeb(sWebAddress) Then
                    s1 = "  版本: " + strFlashVersionCPU + vbCrLf + "更新成: " + strFlashVersionWeb + " ?"
                    If MessageBox.Show(Me, s1, "<4A>確認更新",
                              MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                        Throw New Exception
                    End If
                Else
                    Throw New Exception
                End If

                '----------------------------------------------------------------------------------- Start Updating
                btnEND.Enabled = False
                s1 = "<4> 開始更新,請稍待..."
                Label1.Text = s1
                Do
                    Application.DoEvents()
                Loop While Label1.Text <> s1

                If bWeb Then
                    sWebAddress = strBaseAddress + Mid(strModelName, 4, 5) + "/CTC" + Mid(strModelName, 4, 5) + ".bin"
                Else
                    ' The local path also uses a folder named after the four hex digits of the
                    ' firmware version. For example, "[ 0312 ]" gives "0312".
                    sWebAddress = strBaseAddress + Mid(strModelName, 4, 5) + "\" + Mid(strFlashVersionWeb, 3, 4) + "\CTC" + Mid(strModelName, 4, 5) + ".bin"
                End If

                If DoUpdate(sWebAddress) Then
                    _RS232.Close()
                    s1 = "  原版本: " + strFlashVersionCPU + vbCrLf + "已更新成: " + strFlashVersionWeb
                    MessageBox.Show(Me, s1, "更新完成",
                              MessageBoxButtons.OK, MessageBoxIcon.None)
                Else
                    Throw New Exception
                End If
            Catch ex As Exception
                ' Every failure in the steps above, including the user declining, ends here and
                ' closes the port. The next attempt therefore starts from a closed, renameable
                ' port.
                _RS232.Close()
            End Try
        Finally
            ' Because fFindDevice is now False, the next ConfirmOnePort call sets the port name
            ' again and opens the port if needed.
            btnAutoFindPort.Enabled = True
            btnSpecifyFindPort.Enabled = True
            fFindDevice = False
            cbbCOM.Enabled = True
            btnUPDATE.Enabled = True
            btnEND.Enabled = True
        End Try
    End Sub


    ''' <summary>
    ''' End stops the whole application at once. No form closing events run.
    ''' </summary>
    Private Sub btnEND_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEND.Click
        End
    End Sub

End Class
