''' <summary>
''' Builds a demonstration web form and handles what it posts back. GenPage writes an HTML table
''' with a header, two buttons and six striped rows, then adds a hidden ref_page field that carries
''' link. PagePut parses the posted data into lPairs and tPair. It logs the dummy button's value,
''' and it launches a site when the launch button was pressed. HSPI.InitIO registers an instance
''' with link, linktext and page_title all set to the plug-in name.
''' </summary>
Public Class clsWebLink1
    Public link As String 'link to this page
    Public linktext As String 'carries user input from a page
    Public page_title As String 'the title that shows at the top of the page
    Public lPairs As Long 'used to decode passed data
    Public tPair() As Pair '  "
    Function GenPage(ByRef lnk As String) As String
        Dim stb As New System.Text.StringBuilder
        Dim idx As Short
        ' row is 0 or 1 and indexes cells, so each Xor 1 switches the next row between the even
        ' and odd styles.
        Dim row As Short = 0
        Dim cells(1) As String
        cells(0) = "tableroweven"
        cells(1) = "tablerowodd"

        stb.Append(HTMLPublic.HTML_StartForm(""))
        stb.Append(HTMLPublic.HTML_StartTable(0, 0, 60, 0))
        stb.Append("<tr>")
        stb.Append(HTMLPublic.HTML_StartCell("tableheader", 6, 0, True))
        stb.Append("Sample Table Inside A Web Form")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append("<tr>")
        stb.Append(HTMLPublic.HTML_StartCell("tablecolumn", 3, 0, True))
        stb.Append("This Covers 3 Columns In My Table")
        stb.Append("</td>")
        stb.Append(HTMLPublic.HTML_StartCell("tablecolumn", 3, 0, True))
        stb.Append("And this covers the OTHER 3")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append("<tr>")
        stb.Append(HTMLPublic.HTML_StartCell("", 6, 3, False))
        stb.Append(HTMLPublic.FormButton("LaunchButton", "HomeSeer New Window", "Go to the HomeSeer site in a new browser.", "", "formbutton", True))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        ' The button rows do not use cells, but flipping row here keeps the stripe phase counting
        ' them; after both flips row is back to 0.
        row = row Xor 1 'virtual row increment

        stb.Append("<tr>")
        stb.Append(HTMLPublic.HTML_StartCell("", 6, 2, False))
        ' The message is the first argument and "DummyButton" the second. PagePut relies on this:
        ' it finds the pair whose value is dummybutton and logs that pair's name, which is this
        ' message.
        stb.Append(HTMLPublic.FormButton("This button has this string as a value.", "DummyButton", "Click me to see my value in the log.", "", "formbutton", True))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        row = row Xor 1 'virtual row increment

        ' The first cell spans idx+1 columns and the second spans 5-idx, so each row fills the
        ' header's 6 columns. For idx=2 that is 3+3. At idx=5 the first cell spans all 6 and the
        ' second is skipped. The second cell takes the opposite stripe style.
        For idx = 0 To 5
            stb.Append("<tr>")
            stb.Append(HTMLPublic.HTML_StartCell(cells(row), idx + 1, 1, False))
            stb.Append("This is row " & (idx + 1).ToString)
            stb.Append("</td>")
            If idx < 5 Then
                stb.Append(HTMLPublic.HTML_StartCell(cells(row Xor 1), 5 - idx, 3, False))
                stb.Append("Hello")
                stb.Append("</td>")
            End If
            stb.Append("</tr>" & vbCrLf)
            row = row Xor 1 'virtual row increment
        Next

        stb.Append("</table>" & vbCrLf)
        stb.Append(HTMLPublic.AddHidden("ref_page", link))
        stb.Append("</form>" & vbCrLf)
        Return stb.ToString
    End Function
    Public Function PagePut(ByRef data As String) As String
        Dim bButtonHit As Boolean = False

        ' GetFormData refills the instance fields lPairs and tPair, replacing the pairs from any
        ' earlier post.
        HTMLPublic.GetFormData(data, lPairs, tPair)

        If lPairs > 0 Then
            For idx As Short = 0 To lPairs - 1
                If tPair(idx).Name = "LaunchButton" Then
                    bButtonHit = True
                Else
                    ' The value is trimmed and lower-cased, so "DummyButton" with any casing or
                    ' padding still matches.
                    If tPair(idx).Value.Trim.ToLower = "dummybutton" Then
                        hs.WriteLog("tenHsPower", "The value of the Dummy Button is " & tPair(idx).Name)
                    End If
                End If
            Next
        End If

        If bButtonHit Then
            HTMLPublic.LaunchApp("http://HomeSeer.com", "", "")
        End If
        PagePut = ""
    End Function

End Class
