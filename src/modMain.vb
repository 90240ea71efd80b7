''' <summary>
''' The plug-in's shared state: the host, the polling interval, the power status and the values
''' last written to the devices.
''' </summary>
Module modMain
    Public hs As Scheduler.HSHost
    Public callback As Scheduler.clsHSPI
    Public InterfaceVersion As Integer
    Public gIOEnabled As Boolean
    Public gTimerInterval As Integer
    Public SavedALS As Integer
    Public SavedBF As Integer
    Public SavedBLP As Integer
    Public SavedBL As Integer
    Public SavedBFL As Integer
    Public ps As clsPowerStatus

    ''' <summary>
    ''' Reads the polling interval in seconds (default 30) and the power status once. Returns ""
    ''' when the power status can be read, else the error.
    ''' </summary>
    Function InitHW(ByVal port As Integer) As String
        gTimerInterval = CInt(hs.GetINISetting("Settings", "TimerInterval", "30", "tenHsPower.ini"))
        ps = New clsPowerStatus
        If ps.Update() Then Return ""
        Return "tenHsPower: unable to read the power status"
    End Function
End Module
