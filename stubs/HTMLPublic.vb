' Stand-in for the host's HTML helpers that plug-in pages are built with, and for the Pair and
' UserRight types of its interface, with only what clsWebLink1 and HSUser use. Each helper returns
' HTML made from its arguments; LaunchApp has no browser to start here and logs what it would
' launch.

Public Class Pair
    Public Name As String
    Public Value As String
End Class

Public Class UserRight
End Class

Public Module HTMLPublic
    Private Function Quote(ByVal value As String) As String
        Return "'" & Net.WebUtility.HtmlEncode(value) & "'"
    End Function

    Public Function HTML_StartForm(ByVal name As String) As String
        Return "<form name=" & Quote(name) & " method='post'>" & vbCrLf
    End Function

    Public Function HTML_StartTable(ByVal border As Integer, ByVal cellPadding As Integer, ByVal widthPercent As Integer, ByVal cellSpacing As Integer) As String
        Return String.Format("<table border='{0}' cellpadding='{1}' width='{2}%' cellspacing='{3}'>", border, cellPadding, widthPercent, cellSpacing) & vbCrLf
    End Function

    ''' <summary>align: 0 none, 1 left, 2 center, 3 right.</summary>
    Public Function HTML_StartCell(ByVal className As String, ByVal colSpan As Integer, ByVal align As Integer, ByVal noWrap As Boolean) As String
        Dim alignments() As String = {"", " align='left'", " align='center'", " align='right'"}
        Return "<td class=" & Quote(className) & " colspan='" & colSpan & "'" & alignments(align) & If(noWrap, " nowrap", "") & ">"
    End Function

    Public Function FormButton(ByVal name As String, ByVal value As String, ByVal toolTip As String, ByVal onClick As String, ByVal className As String, ByVal submit As Boolean) As String
        Return "<input type='" & If(submit, "submit", "button") & "' name=" & Quote(name) & " value=" & Quote(value) & " title=" & Quote(toolTip) & " onclick=" & Quote(onClick) & " class=" & Quote(className) & ">"
    End Function

    Public Function AddHidden(ByVal name As String, ByVal value As String) As String
        Return "<input type='hidden' name=" & Quote(name) & " value=" & Quote(value) & ">" & vbCrLf
    End Function

    ''' <summary>
    ''' Parses posted form data, name=value pairs joined by &amp; and URL-encoded, into count and
    ''' pairs.
    ''' </summary>
    Public Sub GetFormData(ByVal data As String, ByRef count As Long, ByRef pairs() As Pair)
        Dim fields() As String = data.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
        ReDim pairs(fields.Length - 1)
        For i As Integer = 0 To fields.Length - 1
            Dim nameValue() As String = fields(i).Split({"="c}, 2)
            pairs(i) = New Pair With {.Name = Net.WebUtility.UrlDecode(nameValue(0)), .Value = Net.WebUtility.UrlDecode(If(nameValue.Length = 2, nameValue(1), ""))}
        Next
        count = fields.Length
    End Sub

    Public Sub LaunchApp(ByVal path As String, ByVal arguments As String, ByVal workingDirectory As String)
        HSHost.Log("LaunchApp", Trim("would launch " & path & " " & arguments))
    End Sub
End Module
