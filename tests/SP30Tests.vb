' The jobs of SP30, run through formSP30 as the program runs it, with the stand-ins of stubs/ behind it:
' GPS devices behind socat ptys linked as /dev/ttyUSB<n>, and nginx as the update server.
Public Class SP30Tests
    Implements IDisposable

    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' Every process started through Start, so that Dispose can kill each of them and no socat,
    ''' nginx or script outlives its test.
    ''' </summary>
    Private ReadOnly StandIns As New List(Of Process)

    Private Function Start(ByVal file As String, ByVal args As String) As Process
        Dim p As Process = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .WorkingDirectory = Root})
        StandIns.Add(p)
        Return p
    End Function

    Private Sub StartDevice(ByVal link As String, ByVal name As String, Optional ByVal image As String = "/dev/null")
        Start("socat", "PTY,link=" & link & ",raw,echo=0 EXEC:""mono stubs/bin/Debug/net48/GpsDevice.exe " & name & " 0102 " & image & """")
        ' socat makes the link only after it starts, so this waits for it, polling every 50 ms
        ' with no time limit, before anything lists the ports.
        Do Until File.Exists(link)
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Private Sub StartServer()
        Start("nginx", "-p stubs/ -c nginx.conf")
        ' Set for this process, so HTTP requests made in it that honour http_proxy reach the local
        ' server instead of the real one.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:8030")
        ' A fixed half-second wait for nginx to start listening.
        Threading.Thread.Sleep(500)
    End Sub

    ' Opens the form as the program does, with a device of that name behind /dev/ttyUSB10, and picks that port.
    Private Function OpenForm(ByVal name As String, Optional ByVal image As String = "/dev/null") As formSP30
        ' The device starts before the form is made and shown, so its link is already there when
        ' the form lists the ports.
        StartDevice("/dev/ttyUSB10", name, image)
        Dim form As New formSP30
        form.Show()
        form.cbbCOM.Text = "/dev/ttyUSB10"
        Return form
    End Function

    ' Clicks 更新 and answers each message box that the form shows: Yes to the confirm of the update, OK to
    ' the others. Returns their captions.
    Private Function ClickUpdate(ByVal form As formSP30) As List(Of String)
        Dim captions As New List(Of String)
        ' A WinForms timer ticks on the UI thread, so it keeps firing every 200 ms while
        ' PerformClick is inside a modal box's message loop, and can answer each box.
        Using answer As New Timer With {.Interval = 200}
            AddHandler answer.Tick, Sub()
                                        Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot form AndAlso f.Visible)
                                        If box Is Nothing Then Return
                                        captions.Add(box.Text)
                                        ' Setting DialogResult on a modal form ends its ShowDialog
                                        ' with that result.
                                        box.DialogResult = If(box.Text = "<4A>確認更新", DialogResult.Yes, DialogResult.OK)
                                    End Sub
            answer.Start()
            form.btnUPDATE.PerformClick()
        End Using
        ' The captions are in the order the boxes showed; once the click returns the timer is
        ' disposed, so later boxes go unanswered.
        Return captions
    End Function

    Private Function Run(ByVal file As String, ByVal args As String) As String
        ' Output is read to its end before WaitForExit, so a full pipe can't block the child.
        Dim p As Process = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In StandIns
            Run("kill", p.Id.ToString)
            p.WaitForExit()
        Next
        ' Removes the dangling link made by one test; File.Delete does not throw when the file is
        ' absent.
        File.Delete("/dev/ttyUSB12")
    End Sub

    <Fact>
    Public Sub Start_ListsAndCountsTheSerialPorts()
        Using form As formSP30 = OpenForm("GPSTSP30")
            Assert.Contains("/dev/ttyUSB10", form.cbbCOM.Items.Cast(Of String))
            ' Label1 reports the count of every listed port, so it is checked against the combo
            ' box, not a fixed number.
            Assert.Equal("偵測到共 " & form.cbbCOM.Items.Count & " 個 COM 埠.", form.Label1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub End_ClosesTheProgramStartedAsTheReadmeSays()
        Dim program As Process = Start("bash", "start.sh")
        ' --sync waits for a visible window named exactly SP30, timeout caps that at 60 s, and the
        ' first id found is used.
        Dim window As String = Run("timeout", "60 xdotool search --sync --onlyvisible --name ^SP30$").Split()(0)
        ' 退出 stands at (304, 266) of the form's 383-pixel-wide design, which Mono scales to its font.
        Dim scale As Double = CInt(Text.RegularExpressions.Regex.Match(Run("xdotool", "getwindowgeometry " & window), "(\d+)x").Groups(1).Value) / 383
        Run("xdotool", "mousemove --window " & window & " " & CInt(304 * scale) & " " & CInt(266 * scale) & " click 1")
        Assert.True(program.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub SingleSearch_ShowsTheUpdatableDevice_AgainAndAgain()
        Using form As formSP30 = OpenForm("GPSTSP30")
            ' A second search on the same port has to find the device again.
            For search As Integer = 1 To 2
                form.btnSpecifyFindPort.PerformClick()
                ' The model shown is the name from its 4th character on: "GPSTSP30" gives "TSP30".
                Assert.Equal("TSP30", form.lblModelName.Text)
                Assert.Equal("0102", form.lblFullVersion.Text)
                Assert.Equal("偵測了 /dev/ttyUSB10 ,發現可更新裝置.", form.Label1.Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SingleSearch_PassesOverADeviceWithoutT()
        Using form As formSP30 = OpenForm("GPSXSP30")
            form.btnSpecifyFindPort.PerformClick()
            Assert.Equal("偵測了 /dev/ttyUSB10 ,未發現可更新裝置.", form.Label1.Text)
            ' A device that is not updatable leaves the model label empty.
            Assert.Equal("", form.lblModelName.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Searches_GoOnPastAPortThatCannotBeOpenedAndADeviceThatIsNotUpdatable()
        StartDevice("/dev/ttyUSB11", "GPSTSP30")
        ' A link to nothing: it is listed as a port but cannot be opened.
        Run("ln", "-s /dev/ttyUSB-gone /dev/ttyUSB12") ' a port that is listed but cannot be opened
        Using form As formSP30 = OpenForm("GPSXSP30")
            Assert.Equal({"/dev/ttyUSB10", "/dev/ttyUSB12"}, form.cbbCOM.Items.Cast(Of String).Take(2))
            form.cbbCOM.Text = "/dev/ttyUSB12"
            form.btnSpecifyFindPort.PerformClick()
            Assert.Equal("偵測了 /dev/ttyUSB12 ,未發現可更新裝置.", form.Label1.Text)
            form.cbbCOM.Text = "/dev/ttyUSB11"
            form.btnSpecifyFindPort.PerformClick()
            ' The automatic search has to pass over the unopenable link and the device on ttyUSB10
            ' and still report ttyUSB11.
            form.btnAutoFindPort.PerformClick()
            Assert.Equal("偵測了 /dev/ttyUSB11 ,發現可更新裝置.", form.Label1.Text)
            Assert.Equal("TSP30", form.lblModelName.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Update_AfterASearch_SendsTheServedFirmwareToTheDevice()
        Dim image As String = Path.GetTempFileName()
        StartServer()
        Using form As formSP30 = OpenForm("GPSTSP30", image)
            form.btnSpecifyFindPort.PerformClick()
            Assert.Equal({"<4A>確認更新", "更新完成"}, ClickUpdate(form))
            Assert.Equal("=== 完成更新 ! ===", form.Label1.Text)
            Assert.Equal(form.ProgressBar1.Maximum, form.ProgressBar1.Value)
            Dim served() As Byte = File.ReadAllBytes(Path.Combine(Root, "stubs/www/GSP/TSP30/CTCTSP30.bin"))
            Assert.Equal(served.Skip(12), File.ReadAllBytes(image))
        End Using
    End Sub

    <Fact>
    Public Sub Update_StopsWhenTheServerAsksForANewerUpdater()
        Dim image As String = Path.GetTempFileName()
        StartServer()
        ' No search is made before the update here.
        Using form As formSP30 = OpenForm("GPSTOLD1", image)
            Assert.Equal({"<3A>更新程式已過時"}, ClickUpdate(form))
            ' An empty image shows that no packet reached the device.
            Assert.Empty(File.ReadAllBytes(image))
            ' And, not AndAlso, so all four buttons are checked, each of which must be enabled
            ' again after the update stops.
            Assert.True(form.btnUPDATE.Enabled And form.btnSpecifyFindPort.Enabled And form.btnAutoFindPort.Enabled And form.btnEND.Enabled)
        End Using
    End Sub
End Class
