Imports System.Text.RegularExpressions
Imports Xunit

' The message box example page, fetched and its buttons pressed as a browser does.
<Collection("server")>
Public Class SSMessageTests
    Private Const Page As String = "/SSMessage.aspx"
    Private ReadOnly server As ServerFixture

    Public Sub New(ByVal server As ServerFixture)
        Me.server = server
    End Sub

    Private Shared Function Message(ByVal html As String) As String
        ' The regex reads the text of the label that renders the message; [^<]* stops at the first
        ' tag. If nothing matches, Groups(1).Value is "", so a missing label fails the assertions
        ' as an empty message.
        Return Regex.Match(html, "<span id=""Box_lblmsg"">([^<]*)</span>").Groups(1).Value
    End Function

    Private Shared Function Buttons(ByVal html As String) As String()
        ' The result holds the suffix of each named button, in page order. For example,
        ' name="Box$btnYES" yields "YES", so a comparison with {"YES", "NO"} also checks the
        ' order.
        Return Regex.Matches(html, "name=""Box\$btn(\w+)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub ShowsTitleMessageIconAndYesNo()
        Dim html As String = server.GetPage(Page)
        Assert.Contains("class=msTitle>Scan</TD>", html)
        Assert.Equal("Keep the scanned pages?", Message(html))
        Assert.Contains("<IMG src='images/warning.gif' >", html)
        Assert.Equal({"YES", "NO"}, Buttons(html))
        Assert.StartsWith("GIF", server.GetPage("/images/warning.gif"))
    End Sub

    <Theory, InlineData("YES", "YES pressed: the pages are kept."), InlineData("NO", "NO pressed: the pages are discarded.")>
    Public Sub YesAndNoRaiseTheirEvents(ByVal button As String, ByVal shown As String)
        ' ASP.NET raises a button's click only when that button's name and value are in the posted
        ' form. The form starts from the page's own hidden fields, so the view state goes with it.
        Dim html As String = server.PostBack(Page, server.GetPage(Page), "Box$btn" & button, button)
        Assert.Equal(shown, Message(html))
        Assert.Equal({"OK"}, Buttons(html))
    End Sub

    <Fact>
    Public Sub OkRaisesItsEvent()
        ' OK is reached only through a YES or NO press. The second postback uses that response,
        ' and its view state, rather than a fresh page.
        Dim html As String = server.PostBack(Page, server.GetPage(Page), "Box$btnYES", "YES")
        html = server.PostBack(Page, html, "Box$btnOK", "OK")
        Assert.Equal("OK pressed. Keep the scanned pages?", Message(html))
        Assert.Equal({"YES", "NO"}, Buttons(html))
    End Sub
End Class
