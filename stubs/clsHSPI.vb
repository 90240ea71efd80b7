' Stand-in for the home-automation host program that loads the plug-in: the callback object that
' it hands to RegisterCallback and the host interface behind it, with only the calls that the
' plug-in makes. Devices, help links and web pages are kept in memory; the log is standard output.

Public Class clsHSPI
    Private ReadOnly host As New HSHost

    Public Function GetHSIface() As HSHost
        Return host
    End Function
End Class

Public Class HSHost
    Public ReadOnly DeviceValues As New ConcurrentDictionary(Of String, Integer)
    Public ReadOnly DeviceStrings As New ConcurrentDictionary(Of String, String)
    Public ReadOnly HelpLinks As New List(Of String())
    Public ReadOnly Pages As New Dictionary(Of String, Object)

    Friend Shared Sub Log(ByVal source As String, ByVal message As String)
        Console.WriteLine(Format(Now, "HH:mm:ss") & " " & source & ": " & message)
    End Sub

    Public Sub WriteLog(ByVal source As String, ByVal message As String)
        Log(source, message)
    End Sub

    Public Function InterfaceVersion() As Integer
        Return 3
    End Function

    Public Sub SetDeviceValueByName(ByVal name As String, ByVal value As Integer)
        DeviceValues(name) = value
        Log("Device", name & " value = " & value)
    End Sub

    Public Sub SetDeviceStringByName(ByVal name As String, ByVal text As String, ByVal reset As Boolean)
        DeviceStrings(name) = text
        Log("Device", name & " string = " & text)
    End Sub

    ''' <summary>
    ''' Reads a plug-in's setting from the INI file of that name in the working directory.
    ''' </summary>
    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal fileName As String) As String
        If Not File.Exists(fileName) Then Return defaultValue
        Dim current As String = ""
        For Each line As String In File.ReadAllLines(fileName)
            Dim parts() As String = line.Trim.Split({"="c}, 2)
            If parts(0).StartsWith("[") Then
                current = parts(0).Trim("["c, "]"c)
            ElseIf current = section AndAlso parts.Length = 2 AndAlso parts(0).Trim = key Then
                Return parts(1).Trim
            End If
        Next
        Return defaultValue
    End Function

    Public Sub RegisterHelpLink(ByVal url As String, ByVal text As String, ByVal pluginName As String, ByVal flags As Integer)
        HelpLinks.Add({pluginName, url, text})
    End Sub

    Public Sub UnRegisterHelpLinks(ByVal pluginName As String)
        HelpLinks.RemoveAll(Function(l) l(0) = pluginName)
    End Sub

    ''' <summary>
    ''' Registers a plug-in's web page under its link; the host serves it with GenPage and hands
    ''' it posted forms through PagePut.
    ''' </summary>
    Public Sub RegisterLink(ByVal page As Object)
        Pages(page.link) = page
    End Sub
End Class
