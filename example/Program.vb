' Does the host program's part for the plug-in, and no more: creates HSPI, hands RegisterCallback
' the host's callback object, starts the IO and lets the timer poll. Commands, one a line on
' standard input:
'   set <device code> <command>   calls SetIOEx, as the host does for a device command
'   page                          prints the plug-in's registered web page
'   post <form data>              hands posted form data to that page
' End of input shuts the IO down.
Module Program
    Sub Main()
        Dim plugin As New HSPI_TENHSPOWER.HSPI
        Dim callback As Object = New Scheduler.clsHSPI
        plugin.RegisterCallback(callback)
        Dim host As Scheduler.HSHost = callback.GetHSIface
        Console.WriteLine("Name: " & plugin.Name)
        Console.WriteLine("InitIO: " & plugin.InitIO(0))

        Dim line As String = Console.ReadLine
        Do Until line Is Nothing
            Dim words() As String = line.Split({" "c}, 3)
            Select Case words(0)
                Case "set"
                    plugin.SetIOEx(Nothing, words(1).Substring(0, 1), words(1).Substring(1), CShort(words(2)), 0, 0, 0, "", "")
                Case "page"
                    Console.WriteLine(host.Pages(plugin.Name).GenPage(plugin.Name))
                Case "post"
                    host.Pages(plugin.Name).PagePut(If(words.Length > 1, words(1), ""))
            End Select
            line = Console.ReadLine
        Loop
        plugin.ShutdownIO()
    End Sub
End Module
