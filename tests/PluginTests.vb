''' <summary>
''' Runs the plug-in as the host does, with the host stand-in: RegisterCallback, InitIO, the
''' timer's ticks every second and the registered web page. Each test writes the power-status file
''' that the kernel32 stand-in reads.
''' </summary>
Public Class PluginTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh instance of this class, so a new plug-in and a new host object behind
    ''' it.
    ''' </summary>
    Private ReadOnly plugin As New HSPI_TENHSPOWER.HSPI
    Private ReadOnly host As Scheduler.HSHost
    ''' <summary>
    ''' Keeps the real console writer so that Logged and Dispose can put it back after output has
    ''' been redirected.
    ''' </summary>
    Private ReadOnly console As TextWriter = System.Console.Out

    Public Sub New()
        ' TimerInterval=1 makes the timer tick every second. Deleting the status file means a test
        ' that writes none sees the power-status read fail.
        File.WriteAllText("tenHsPower.ini", "[Settings]" & vbLf & "TimerInterval=1" & vbLf)
        File.Delete("powerstatus.txt")
        Dim callback As Object = New Scheduler.clsHSPI
        plugin.RegisterCallback(callback)
        ' The host comes from the same callback object that was handed to RegisterCallback, so the
        ' tests can read the devices that the plug-in writes.
        host = callback.GetHSIface
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the polling before the next test rewrites the files. It also restores the console
        ' in case Logged threw before it could.
        plugin.ShutdownIO()
        System.Console.SetOut(console)
    End Sub

    ' Replaces the file whole, so that a tick never reads it half written.
    Private Shared Sub WritePowerStatus(ByVal numbers As String)
        File.WriteAllText("powerstatus.tmp", numbers)
        ' File.Move fails when the target exists, so the old file is deleted first.
        File.Delete("powerstatus.txt")
        File.Move("powerstatus.tmp", "powerstatus.txt")
    End Sub

    ' Waits up to five seconds for a tick to write the device's string.
    Private Function WaitForString(ByVal device As String) As String
        Dim text As String = Nothing
        ' Fifty tries of 100 ms give the five seconds. The function returns Nothing if the device
        ' is never written.
        For i As Integer = 1 To 50
            If host.DeviceStrings.TryGetValue("tenHsPower " & device, text) Then Return text
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    Private Function Logged(ByVal action As Action) As String
        Dim log As New StringWriter
        System.Console.SetOut(log)
        action()
        System.Console.SetOut(console)
        Return log.ToString
    End Function

    ''' <summary>
    ''' Clears both dictionaries so that only what later ticks write is visible.
    ''' </summary>
    Private Sub ClearDevices()
        host.DeviceValues.Clear()
        host.DeviceStrings.Clear()
    End Sub

    <Fact>
    Public Sub FirstTickWritesEachDevice()
        WritePowerStatus("1 8 85 5430 7200")
        Assert.Equal("", plugin.InitIO(0))
        WaitForString("Battery Full Lifetime Minutes")

        Assert.Equal(1, host.DeviceValues("tenHsPower AC Line Status"))
        Assert.Contains("plug.png", host.DeviceStrings("tenHsPower AC Line Status"))
        Assert.Contains("Online", host.DeviceStrings("tenHsPower AC Line Status"))
        Assert.True(host.DeviceStrings.ContainsKey("tenHsPower Last Power Restore"))
        Assert.Equal("Charging", host.DeviceStrings("tenHsPower Battery Flag"))
        Assert.Equal(85, host.DeviceValues("tenHsPower Battery Life Percent"))
        Assert.Equal("85%", host.DeviceStrings("tenHsPower Battery Life Percent"))
        ' 5430 s is 5430 \ 3600 = 1 hour, 90 Mod 60 = 30 minutes and 30 s, which gives 1:30:30.
        ' The minutes device below holds 5430 \ 60 = 90.
        Assert.Equal("1:30:30", host.DeviceStrings("tenHsPower Battery Lifetime"))
        Assert.Equal(90, host.DeviceValues("tenHsPower Battery Lifetime Minutes"))
        Assert.Equal("2:00:00", host.DeviceStrings("tenHsPower Battery Full Lifetime"))
        Assert.Equal(120, host.DeviceValues("tenHsPower Battery Full Lifetime Minutes"))
    End Sub

    <Fact>
    Public Sub ChangedStatusWritesOnlyWhatChangedAndStampsTheFailure()
        WritePowerStatus("1 8 85 5430 7200")
        plugin.InitIO(0)
        WaitForString("Battery Full Lifetime Minutes")
        ClearDevices()

        ' Only the AC line and the percent change here. The last assert expects only those two
        ' device values to be rewritten, while going offline adds a failure time stamp string.
        WritePowerStatus("0 8 40 5430 7200")
        Assert.Equal("40%", WaitForString("Battery Life Percent"))
        Assert.Contains("battery.png", host.DeviceStrings("tenHsPower AC Line Status"))
        Assert.Contains("Offline", host.DeviceStrings("tenHsPower AC Line Status"))
        Assert.True(host.DeviceStrings.ContainsKey("tenHsPower Last Power Failure"))
        Assert.Equal({"tenHsPower AC Line Status", "tenHsPower Battery Life Percent"}, host.DeviceValues.Keys.OrderBy(Function(k) k))
    End Sub

    <Fact>
    Public Sub NoPowerStatusReturnsTheErrorAndPollsNothing()
        ' No status file exists yet, so the read fails and InitIO returns the error. Waiting 1.5
        ' s, longer than one tick, shows that nothing was polled.
        Assert.Equal("tenHsPower: unable to read the power status", plugin.InitIO(0))
        WritePowerStatus("1 8 85 5430 7200")
        Thread.Sleep(1500)
        Assert.Empty(host.DeviceValues)

        ' Once the file exists, a second InitIO succeeds and polling starts.
        Assert.Equal("", plugin.InitIO(0))
        Assert.Equal("85%", WaitForString("Battery Life Percent"))
    End Sub

    <Fact>
    Public Sub ShutdownIOStopsPollingAndInitIOStartsItAgain()
        WritePowerStatus("1 8 85 5430 7200")
        plugin.InitIO(0)
        WaitForString("Battery Full Lifetime Minutes")
        plugin.ShutdownIO()
        ClearDevices()

        WritePowerStatus("0 0 40 5430 7200")
        ' Waits longer than one interval to show that no tick ran after ShutdownIO.
        Thread.Sleep(1500)
        Assert.Empty(host.DeviceValues)

        Assert.Equal("", plugin.InitIO(0))
        Assert.Equal("40%", WaitForString("Battery Life Percent"))
        Assert.Contains("Offline", host.DeviceStrings("tenHsPower AC Line Status"))
        Assert.True(host.DeviceStrings.ContainsKey("tenHsPower Last Power Failure"))
        ' Flag 0 differs from the 8 read before the shutdown, so the restarted polling writes it.
        Assert.Equal(0, host.DeviceValues("tenHsPower Battery Flag"))
    End Sub

    <Fact>
    Public Sub SetIOExLogsItsCommand()
        ' The house code "A" and unit "1" show up joined as A1 in the log.
        Assert.Contains("SetIOEx for A1, Cmd=2,", Logged(Sub() plugin.SetIOEx(Nothing, "A", "1", 2, 0, 0, 0, "", "")))
    End Sub

    <Fact>
    Public Sub PowerStatusTextRules()
        Dim status As New HSPI_TENHSPOWER.clsPowerStatus
        ' 255 and -1 are the unknown markers, so every text property gives "Unknown".
        WritePowerStatus("255 255 255 -1 -1")
        Assert.True(status.Update())
        Assert.Equal("Unknown", status.BatteryFlagString)
        Assert.Equal("Unknown", status.BatteryLifePercentString)
        Assert.Equal("Unknown", status.BatteryLifetimeString)
        Assert.Equal("Unknown", status.BatteryFullLifetimeString)

        WritePowerStatus("1 135 100 59 36000")
        Assert.True(status.Update())
        ' 135 = 128 + 4 + 2 + 1. The names come out in FlagNames' order. 59 s gives 0:00:59 and
        ' 36000 s gives 10:00:00.
        Assert.Equal("High, Low, Critical, No system battery", status.BatteryFlagString)
        Assert.Equal("100%", status.BatteryLifePercentString)
        Assert.Equal("0:00:59", status.BatteryLifetimeString)
        Assert.Equal("10:00:00", status.BatteryFullLifetimeString)
    End Sub

    <Fact>
    Public Sub WebPageHoldsTheFormThatInitIORegisters()
        ' InitIO's result is ignored here. The test expects the page to be registered even though
        ' no status file was written.
        plugin.InitIO(0)
        Dim html As String = host.Pages("tenHsPower").GenPage("tenHsPower")

        Assert.StartsWith("<form", html)
        Assert.Contains("name='LaunchButton'", html)
        Assert.Contains("value='DummyButton'", html)
        For row As Integer = 1 To 6
            Assert.Contains("This is row " & row & "<", html)
        Next
        Assert.Contains("<input type='hidden' name='ref_page' value='tenHsPower'>", html)
        Assert.EndsWith("</form>" & vbCrLf, html)
    End Sub

    <Fact>
    Public Sub PostedFormLogsTheButtonPressed()
        plugin.InitIO(0)
        Dim page As Object = host.Pages("tenHsPower")

        ' UrlDecode turns each "+" into a space. The button's name carries the text, and its value
        ' is DummyButton.
        Assert.Contains("The value of the Dummy Button is This button has this string as a value.", Logged(Sub() page.PagePut("This+button+has+this+string+as+a+value.=DummyButton&ref_page=tenHsPower")))
        Dim launches() As String = Logged(Sub() page.PagePut("LaunchButton=New+Window&ref_page=tenHsPower")).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Assert.Single requires the launch post to log exactly one line.
        Assert.Contains("LaunchApp: would launch http://", Assert.Single(launches))
        ' Empty form data splits into zero pairs, so nothing is logged.
        Assert.Equal("", Logged(Sub() page.PagePut("")))
    End Sub
End Class
