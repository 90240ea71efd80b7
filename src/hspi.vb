' Runs a plug-in that reports the machine's power and battery status to the host as device values
' and strings. RegisterCallback stores the host interface in hs. InitIO registers a help link and
' the web page, calls InitHW, and only on success lets InitCommon start a repeating timer. On each
' tick, Timer1_Elapsed refreshes ps and compares every reading with its Saved copy, writing
' devices only when a value changed. ShutdownIO stops the timer and clears gIOEnabled so InitIO
' can run again; the other members return fixed answers to the host.
Imports System.Timers
Imports System.Threading


''' <summary>
''' this is the main class that interfaces with HS
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class HSPI
    Inherits MarshalByRefObject

    Dim AlreadyDisplayedError As Boolean

    ''' <summary>
    ''' WithEvents lets Timer1_Elapsed handle whichever timer is assigned here; InitCommon makes a
    ''' new one on each start.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer

    ''' <summary>
    ''' These capability and event constants are bit flags, each a distinct power of two.
    ''' </summary>
    Private Const CA_X10 As Short = 1
    Private Const CA_IR As Short = 2
    Private Const CA_IO As Short = 4
    Private Const CA_THERM As Short = 16
    Private Const CA_MUSIC As Short = 32
    Private Const EV_TYPE_X10 As Short = 1
    Private Const EV_TYPE_LOG As Short = 2
    Private Const EV_TYPE_STATUS_CHANGE As Short = 4
    Private Const EV_TYPE_AUDIO As Short = 8
    Private Const EV_TYPE_X10_TRANSMIT As Short = 16
    Private Const EV_TYPE_CONFIG_CHANGE As Short = 32
    Private Const EV_TYPE_STRING_CHANGE As Short = 64

    Private RAW_PAGE As Boolean
    Private lPairs As Integer
    Private tPair() As Pair
    Public link As String
    Public linktext As String
    Public page_title As String
    Private tval As Integer

    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        Dim reading As Integer
        Dim StringResult As String

        ' ps is refreshed first so every value read below comes from the same update.
        ps.Update()

        reading = ps.ACLineStatusValue
        ' SavedALS starts at -1, so the first reading is always written, and a first reading of 0
        ' stamps the failure time.
        If reading <> SavedALS Then
            hs.SetDeviceValueByName("tenHsPower AC Line Status", reading)
            SavedALS = reading

            ' The icon and the label are chosen from the same reading: 0 gives battery.png and
            ' Offline, 1 gives plug.png and Online, and any other value gives unknown.png and
            ' Unknown.
            StringResult = "<table><td><img alt=' ' src='/tenHsPower/"
            Select Case reading
                Case 0
                    StringResult = StringResult & "battery.png"
                Case 1
                    StringResult = StringResult & "plug.png"
                Case Else
                    StringResult = StringResult & "unknown.png"
            End Select
            StringResult = StringResult & "' width='16' height='16'></td><td valign='middle' align='left'><font color='#000000'>"
            Select Case reading
                Case 0
                    StringResult = StringResult & "Offline"
                    ' Format with "G" writes the general date and time. Failure and restore times
                    ' are stamped only when the status changes, not on every tick.
                    hs.SetDeviceStringByName("tenHsPower Last Power Failure", Format(Now, "G"), False)
                Case 1
                    StringResult = StringResult & "Online"
                    hs.SetDeviceStringByName("tenHsPower Last Power Restore", Format(Now, "G"), False)
                Case Else
                    StringResult = StringResult & "Unknown"
            End Select
            StringResult = StringResult & "</font></td></table>"
            hs.SetDeviceStringByName("tenHsPower AC Line Status", StringResult, False)
        End If

        reading = ps.BatteryFlagValue
        ' The numeric value and ps.BatteryFlagString are written together, so the device's value
        ' and text stay in step.
        If reading <> SavedBF Then
            hs.SetDeviceValueByName("tenHsPower Battery Flag", reading)
            SavedBF = reading
            hs.SetDeviceStringByName("tenHsPower Battery Flag", ps.BatteryFlagString, False)
        End If

        reading = ps.BatteryLifePercentValue
        If reading <> SavedBLP Then
            hs.SetDeviceValueByName("tenHsPower Battery Life Percent", reading)
            SavedBLP = reading
            hs.SetDeviceStringByName("tenHsPower Battery Life Percent", ps.BatteryLifePercentString, False)
        End If

        reading = ps.BatteryLifetimeValue
        If reading <> SavedBL Then
            hs.SetDeviceValueByName("tenHsPower Battery Lifetime", reading)
            ' reading / 60 gives the minutes device, so 5400 gives 90. CInt rounds halves to even,
            ' so 150 gives 2.5 and then 2.
            hs.SetDeviceValueByName("tenHsPower Battery Lifetime Minutes", CInt(reading / 60))
            SavedBL = reading
            hs.SetDeviceStringByName("tenHsPower Battery Lifetime", ps.BatteryLifetimeString, False)
            hs.SetDeviceStringByName("tenHsPower Battery Lifetime Minutes", Format(reading / 60, "0"), False)
        End If

        reading = ps.BatteryFullLifetimeValue
        ' This repeats the lifetime handling for the full-charge lifetime, with the same change
        ' test and minutes conversion.
        If reading <> SavedBFL Then
            hs.SetDeviceValueByName("tenHsPower Battery Full Lifetime", reading)
            hs.SetDeviceValueByName("tenHsPower Battery Full Lifetime Minutes", CInt(reading / 60))
            SavedBFL = reading
            hs.SetDeviceStringByName("tenHsPower Battery Full Lifetime", ps.BatteryFullLifetimeString, False)
            hs.SetDeviceStringByName("tenHsPower Battery Full Lifetime Minutes", Format(reading / 60, "0"), False)
        End If

    End Sub

#Region "HSPI Interface Implementation"

    ''' <summary>
    ''' Only CA_IO (4) is reported, so the host treats this as an IO plug-in.
    ''' </summary>
    Public Function Capabilities() As Integer
        Return CA_IO

    End Function

    Public ReadOnly Property Name() As String
        Get
            Return "tenHsPower"
        End Get
    End Property

    Public Sub RegisterCallback(ByRef frm As System.Object)

        ' frm is kept as callback, and GetHSIface is called on it late-bound. If no interface
        ' comes back, a message box is shown and InterfaceVersion is left unread.
        callback = CType(frm, Scheduler.clsHSPI)
        hs = frm.GetHSIface
        If hs Is Nothing Then
            MsgBox("Unable to access HS interface", MsgBoxStyle.Critical, "tenHsPower")

        Else
            hs.WriteLog("tenHsPower", "Register callback completed")
            InterfaceVersion = hs.InterfaceVersion()
        End If

    End Sub

    Public Function InterfaceStatus() As Short
        Return 0
    End Function

    Public Function AccessLevel() As Short
        Return 1
    End Function

    Public ReadOnly Property SupportsHS2() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

    Public Sub SetIOEx(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short, ByVal voice_command As String, ByVal host As String)
        ' Only logs the command and its arguments; no device or hardware is changed.
        hs.WriteLog("tenHsPower", "SetIOEx for " & housecode & devicecode & ", Cmd=" & command.ToString & ", Brt=" & brightness.ToString & ", D1/D2=" & data1.ToString & "/" & data2.ToString & ", Vcmd=" & voice_command & ", Host=" & host)

    End Sub

#Region "IO"

    ' this is where IO activity will be processed
    '   it is one of the 3 required methods for an IO module

    Public Function InitIO(ByRef port As Integer) As String

        ' An empty string means success, so a repeated call reports success without creating a
        ' second timer.
        If gIOEnabled Then Return ""

        AlreadyDisplayedError = False

        ' A failure to register the help link is swallowed so that initialisation continues.
        Try
            hs.RegisterHelpLink("http://www.powermonitor-help.example/PowerPlugin", "tenHsPower Help", "tenHsPower", 0)
        Catch ex As Exception
        End Try

        ' The page object gets Name as its link, link text and title.
        hs.RegisterLink(New clsWebLink1 With {.link = Name, .linktext = Name, .page_title = Name})

        Dim StringResult As String = InitHW(port)
        ' The timer starts only when InitHW returns an empty string, and only then is gIOEnabled
        ' set, so after an error a later InitIO tries again.
        If StringResult = "" Then
            InitCommon()
            gIOEnabled = True
        End If
        InitIO = StringResult

    End Function

    Private Sub InitCommon()

        Timer1 = New System.Timers.Timer

        ' gTimerInterval is in seconds; for example, 30 becomes 30000 ms.
        Timer1.Interval = gTimerInterval * 1000
        Timer1.AutoReset = True


        ' The Saved values are reset before the timer is enabled. The AC line status and the
        ' battery flag start at -1, which they never read, so their first reading is always written.
        SavedALS = -1
        SavedBF = -1
        ' These three start at 0, so a first reading of 0 is not written until it changes.
        SavedBLP = 0
        SavedBL = 0
        SavedBFL = 0

        ' Enabled is set last, after the Saved values are in place, so the first tick compares
        ' against them.
        Timer1.Enabled = True

    End Sub

    Public Sub ShutdownIO()

        ' If ShutdownIO runs before InitCommon, Timer1 is Nothing and Stop throws; the Try absorbs
        ' that so the rest of the shutdown still runs.
        Try
            Timer1.Stop()
            Timer1.Enabled = False
            Timer1 = Nothing
        Catch ex As Exception
        End Try

        Try ' to erase help links
            ' All help links under the plug-in name are removed, and then the single help link is
            ' registered again.
            hs.UnRegisterHelpLinks("tenHsPower")
            hs.RegisterHelpLink("http://www.powermonitor-help.example/PowerPlugin", "tenHsPower Help", "tenHsPower", 0)
        Catch ex As Exception
        End Try

        ' Clearing this lets a later InitIO go past its early return and start a new timer.
        gIOEnabled = False
    End Sub

#End Region

    ''' <summary>
    ''' Every feature flag from here on is False, so the host offers none of these extra interfaces.
    ''' </summary>
    Public ReadOnly Property SupportsConfigDevice2() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsConditionUI() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsConditionHTML() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsTriggerUI() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsActionUI() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsExtendedButtons() As Boolean
        Get
            Return False
        End Get
    End Property

End Class

''' <summary>
''' Pairs a user name with a UserRight value.
''' </summary>
Public Class HSUser

    Public UserName As String
    Public Rights As UserRight

End Class
