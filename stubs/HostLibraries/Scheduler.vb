' Stand-in for the host's Scheduler library: builds a plugin's HTML page.
Imports System.Text
Imports System.Web.Script.Serialization

Namespace Scheduler.PageBuilderAndMenu
  Public Class clsPageBuilder
    Private header, body, footer As New StringBuilder
    Public suppressDefaultFooter As Boolean
    ''' <summary>
    ''' Div id and its new text, handed back to the browser by postBackProc.
    ''' </summary>
    Public divToUpdate As New Dictionary(Of String, String)

    ''' <summary>
    ''' pageName is ignored in this stub, while HomeSeer's clsPageBuilder keeps it as the page's
    ''' name.
    ''' </summary>
    Public Sub New(pageName As String)
    End Sub

    Public Overridable Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
      Dim json As String = New JavaScriptSerializer().Serialize(divToUpdate)
      divToUpdate.Clear()
      Return json
    End Function

    Public Sub reset()
      header.Clear()
      body.Clear()
      footer.Clear()
    End Sub

    Public Sub AddHeader(html As String)
      header.Append(html)
    End Sub

    Public Sub AddBody(html As String)
      body.Append(html)
    End Sub

    Public Sub AddFooter(html As String)
      footer.Append(html)
    End Sub

    Public Function BuildPage() As String
      Return header.ToString & body.ToString & footer.ToString & If(suppressDefaultFooter, "", "</body></html>")
    End Function

    Public Shared Function DivStart(id As String, style As String) As String
      Return "<div id='" & id & "' style='" & style & "'>"
    End Function

    Public Shared Function DivEnd() As String
      Return "</div>"
    End Function
  End Class
End Namespace

Namespace Scheduler
  Public Class clsJQuery
    Public Class jqTextBox
      Private ReadOnly html As String

      Public Sub New(name As String, type As String, defaultText As String, page As String, size As Integer, submitOnChange As Boolean)
        html = "<form method='post' action='" & page & "'><input type='" & type.ToLower & "' name='" & name & "' id='" & name &
          "' value='" & defaultText & "' size='" & size & "'" & If(submitOnChange, " onchange=""this.form.submit()""", "") & "></form>"
      End Sub

      Public Function Build() As String
        Return html
      End Function
    End Class
  End Class
End Namespace
