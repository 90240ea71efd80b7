''' <summary>
''' The power supply's status as the Windows call GetSystemPowerStatus (kernel32) reads it: each
''' field's value, and its text for the device's status.
''' </summary>
Public Class clsPowerStatus
    Private Structure SYSTEM_POWER_STATUS
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public SystemStatusFlag As Byte
        Public BatteryLifeTime As Integer
        Public BatteryFullLifeTime As Integer
    End Structure

    Private Declare Function GetSystemPowerStatus Lib "kernel32" (ByRef lpSystemPowerStatus As SYSTEM_POWER_STATUS) As Integer

    Private Const Unknown As Byte = 255
    Private Shared ReadOnly FlagNames As New Dictionary(Of Integer, String) From {{1, "High"}, {2, "Low"}, {4, "Critical"}, {8, "Charging"}, {128, "No system battery"}}

    Private status As SYSTEM_POWER_STATUS

    ''' <summary>
    ''' Reads the power status. False when the call fails; the values read last then stay.
    ''' </summary>
    Public Function Update() As Boolean
        Return GetSystemPowerStatus(status) <> 0
    End Function

    ''' <summary>0 offline, 1 online, 255 unknown.</summary>
    Public ReadOnly Property ACLineStatusValue() As Integer
        Get
            Return status.ACLineStatus
        End Get
    End Property

    ''' <summary>Bits 1 high, 2 low, 4 critical, 8 charging, 128 no system battery; 255 unknown.</summary>
    Public ReadOnly Property BatteryFlagValue() As Integer
        Get
            Return status.BatteryFlag
        End Get
    End Property

    Public ReadOnly Property BatteryFlagString() As String
        Get
            If status.BatteryFlag = Unknown Then Return "Unknown"
            Return String.Join(", ", From flag In FlagNames Where (status.BatteryFlag And flag.Key) <> 0 Select flag.Value)
        End Get
    End Property

    ''' <summary>0 to 100; 255 unknown.</summary>
    Public ReadOnly Property BatteryLifePercentValue() As Integer
        Get
            Return status.BatteryLifePercent
        End Get
    End Property

    Public ReadOnly Property BatteryLifePercentString() As String
        Get
            If status.BatteryLifePercent = Unknown Then Return "Unknown"
            Return status.BatteryLifePercent & "%"
        End Get
    End Property

    ''' <summary>Seconds; -1 unknown.</summary>
    Public ReadOnly Property BatteryLifetimeValue() As Integer
        Get
            Return status.BatteryLifeTime
        End Get
    End Property

    Public ReadOnly Property BatteryLifetimeString() As String
        Get
            Return LifetimeString(status.BatteryLifeTime)
        End Get
    End Property

    ''' <summary>Seconds; -1 unknown.</summary>
    Public ReadOnly Property BatteryFullLifetimeValue() As Integer
        Get
            Return status.BatteryFullLifeTime
        End Get
    End Property

    Public ReadOnly Property BatteryFullLifetimeString() As String
        Get
            Return LifetimeString(status.BatteryFullLifeTime)
        End Get
    End Property

    ''' <summary>h:mm:ss, or "Unknown" for -1.</summary>
    Private Shared Function LifetimeString(ByVal seconds As Integer) As String
        If seconds = -1 Then Return "Unknown"
        Return String.Format("{0}:{1:00}:{2:00}", seconds \ 3600, (seconds \ 60) Mod 60, seconds Mod 60)
    End Function
End Class
