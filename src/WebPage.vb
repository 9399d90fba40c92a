' Renders a plugin page for adding a thermostat by IP address and handles that page's postback.
' GetPagePlugin builds a form with an "ip" text box and an empty "message" div. postBackProc reads
' "ip" from the posted data, builds and registers a Thermostat, and writes the outcome into that
' div.
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Public Class WebPage
    Inherits clsPageBuilder

    Public Sub New(pagename As String)
        MyBase.New(pagename)
    End Sub

    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        Dim UrlValues As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(data)
        Dim ip As String = UrlValues.Get("ip")

        ' VB compares Nothing to a string as an empty string, so both a missing and an empty ip
        ' value are skipped.
        If ip <> Nothing Then
            Try
                Dim thermoNew As New Thermostat(ip)
                ' When BuildThermostat returns False, nothing is added and no message is shown.
                If Util.BuildThermostat(thermoNew) = True Then
                    Util.AddNewThermostat(thermoNew)
                    divToUpdate.Add("message", "Thermostat with IP: " & System.Web.HttpUtility.HtmlEncode(ip) & " added.")
                End If
            Catch ex As Exception
                ' Any exception from constructing, building or adding the thermostat ends here,
                ' and the entered IP is still HTML-encoded before it reaches the markup.
                divToUpdate.Add("message", "Error adding thermostat with IP: " & System.Web.HttpUtility.HtmlEncode(ip))
            End Try
        End If

        ' The base handler runs for every postback, whether or not an ip was sent.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function


    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Dim stb As New Text.StringBuilder

        Try
            ' Reset the parent's output stream object. This clears out any residual html code.
            Me.reset()
            ' Note that this does nothing for graphic images linked to this plug-in as they
            ' are processed by a different handler in the system.

            Me.AddHeader(Util.hs.GetPageHeader(pageName, "RadioThermostat", "", "", False, False, False, False, False))

            stb.Append(clsPageBuilder.DivStart("pluginpage", ""))


            ' The control name "ip" is the key postBackProc reads from the posted data.
            Dim ipAddr As New clsJQuery.jqTextBox("ip", "Text", "", "RadioThermostat", 15, False)

            stb.Append("<table frame='box' cellpadding='7'> " & _
                        " <tr><td colspan='2' style='font-weight:bold; font-size:large;'>Manually Add Device:</td></tr>" & _
                        " <tr style='height:9px;'></tr>" & _
                        "<tr><td style='text-align:right'>")
            stb.Append("IP Address: ")
            stb.Append("</td><td>")
            stb.Append(ipAddr.Build())
            stb.Append("</td></tr>" & _
                    " <tr style='height:9px;'></tr>" & _
                    "</table>")

            ' a message area for error messages from the postback
            stb.Append("<br><br><div id='message' class='errormessage'></div>" & vbCrLf)

            stb.Append(clsPageBuilder.DivEnd)

            Me.AddBody(stb.ToString)

            Me.AddFooter(Util.hs.GetPageFooter(False))
            ' The HomeSeer footer is already added above, so the builder's own footer is turned
            ' off.
            Me.suppressDefaultFooter = True
            Return Me.BuildPage()
        Catch ex As Exception
            ' Any failure while building the page returns the literal "error" instead of HTML.
            Return "error"
        End Try
    End Function

End Class
