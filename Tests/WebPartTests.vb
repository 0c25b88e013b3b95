Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' The scan web part on the example host page, fetched and posted back as a browser does.
<Collection("server")>
Public Class WebPartTests
    Private Const Page As String = "/Default.aspx"
    Private ReadOnly server As ServerFixture
    Private ReadOnly settings As String
    ''' <summary>
    ''' These are the shipped presets, in the order the list and the user's stored rows are expected
    ''' to show them.
    ''' </summary>
    Private Shared ReadOnly defaults() As String = {"Document (multipage TIFF)", "Color (JPEG)", "Duplex (PDF)"}

    ' Each test starts from the shipped presets, already copied to the user by a first visit.
    Public Sub New(ByVal server As ServerFixture)
        Me.server = server
        ' The settings file lives under the server's web root, which ServerFixture took from
        ' start.sh's output.
        settings = Path.Combine(server.WebRoot, "wpresources", "ScandAllWPS", "ScandAllWPS_Setting.xml")
        ' Every test starts from the shipped file. The GET that follows is the first visit, which
        ' copies the presets to the requesting user.
        ResetSettings()
        server.GetPage(Page)
    End Sub

    Private Sub ResetSettings()
        ' True overwrites whatever an earlier test stored or deleted.
        File.Copy(Path.Combine(server.Repo, "002_ScandAllWPS", "src", "wpresources", "ScandAllWPS", "ScandAllWPS_Setting.xml"), settings, True)
    End Sub

    Private Shared Function Login(ByVal html As String) As String
        ' The login is taken from the read-only LogonUser field, the same user whose rows the
        ' settings file keeps.
        Return ServerFixture.FormValues(html)("ScanPart$LogonUser")
    End Function

    Private Shared Function Presets(ByVal html As String) As String()
        Dim list As String = Regex.Match(html, "<select name=""ScanPart\$selTemp"".*?</select>", RegexOptions.Singleline).Value
        ' The result holds each option's HTML-decoded value, in list order. For example,
        ' "Bob&#39;s scan" becomes "Bob's scan".
        Return Regex.Matches(list, "value=""([^""]*)""").Cast(Of Match)().Select(Function(m) Net.WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    Private Shared Function Field(ByVal html As String, ByVal name As String) As String
        Return ServerFixture.FormValues(html)("ScanPart$" & name)
    End Function

    ' The user's rows in the settings file, by preset name.
    Private Function StoredPresets(ByVal login As String) As Dictionary(Of String, DataRow)
        Dim data As New DataSet()
        ' ReadSchema reads the file's inline schema, so column types and table names come from the
        ' file itself.
        data.ReadXml(settings, XmlReadMode.ReadSchema)
        ' Stored rows use dots where the login has backslashes, so "CORP\scanuser" is matched as
        ' "CORP.scanuser". A quote in the login would break the filter expression, and two rows
        ' with the same name would make ToDictionary throw.
        Return data.Tables("Templates").Select("user_ID = '" & login.Replace("\", ".") & "'").ToDictionary(Function(r) CStr(r("name")))
    End Function

    Private Function Choose(ByVal html As String, ByVal preset As String) As String
        ' __EVENTTARGET set to the list's name makes ASP.NET raise the list's change event, as the
        ' page's auto-postback would.
        Return server.PostBack(Page, html, "__EVENTTARGET", "ScanPart$selTemp", "ScanPart$selTemp", preset)
    End Function

    <Fact>
    Public Sub FirstVisitCopiesOnlyTheDefaultPresets()
        ResetSettings()
        Dim data As New DataSet()
        data.ReadXml(settings, XmlReadMode.ReadSchema)
        ' The values are given in the table's column order, starting with user_ID and name. A
        ' preset belonging to another user must not be copied on the first visit.
        data.Tables("Templates").Rows.Add("other.user", "Other", "0", "0", "100", "0", "0", "0")
        data.WriteXml(settings, XmlWriteMode.WriteSchema)
        Dim html As String = server.GetPage(Page)
        ' The login field must be rendered read-only and non-empty.
        Assert.Matches("<input type=""text"" value=""[^""]+"" readonly=""ReadOnly"" name=""ScanPart\$LogonUser""", html)
        For Each name In {"Password", "Site", "Folder", "FileName", "Checkin", "TemplateName", "SaveType", "PixelType", "Resolution", "PaperSize", "Orientation", "PaperSupply"}
            Assert.Contains("name=""ScanPart$" & name & """", html)
        Next
        Assert.Contains("href=""vbscript:showDetailScanPart()""", html)
        Assert.Contains("id=""DetailPageScanPart"" style=""display:none; height:100%""", html)
        Assert.Contains("<SCRIPT LANGUAGE=VBScript>", html)
        ' Both the rendered list and the stored rows must hold exactly the three defaults, so the
        ' other user's "Other" was not copied.
        Assert.Equal(defaults, Presets(html))
        Assert.Equal(defaults, StoredPresets(Login(html)).Keys.ToArray())
    End Sub

    <Fact>
    Public Sub MissingSettingsShowOnlyTheLoadError()
        ' Without the settings file, the page shows only the load error; neither the login form
        ' nor the preset list is rendered.
        File.Delete(settings)
        Dim html As String = server.GetPage(Page)
        Assert.Contains("The scan settings cannot be loaded.", html)
        Assert.DoesNotContain("name=""ScanPart$Password""", html)
        Assert.DoesNotContain("name=""ScanPart$selTemp""", html)
    End Sub

    <Fact>
    Public Sub ChoosingAPresetFillsTheDetail()
        Dim html As String = Choose(server.GetPage(Page), "Color (JPEG)")
        Assert.Equal("Color (JPEG)", Field(html, "TemplateName"))
        ' After choosing Color (JPEG), the detail fields are expected to hold that preset's stored
        ' values: save type 3, pixel type 2, resolution 300 and paper supply 0.
        Assert.Equal("3", Field(html, "SaveType"))
        Assert.Equal("2", Field(html, "PixelType"))
        Assert.Equal("300", Field(html, "Resolution"))
        Assert.Equal("0", Field(html, "PaperSupply"))
    End Sub

    <Fact>
    Public Sub AddSavesANewPresetNamedWithAQuote()
        ' The apostrophe checks that a name with a quote can be stored and selected. The same
        ' quote would break a row filter built by string concatenation.
        Dim html As String = server.PostBack(Page, server.GetPage(Page), "ScanPart$TemplateName", "Bob's scan", "ScanPart$Resolution", "600", "ScanPart$AddBtm", "Add")
        ' A new preset is appended after the existing ones, and it becomes the selected one.
        Assert.Equal(defaults.Concat({"Bob's scan"}), Presets(html))
        Assert.Equal("Bob's scan", Field(html, "selTemp"))
        Assert.Equal("600", StoredPresets(Login(html))("Bob's scan")("resolution"))
    End Sub

    <Fact>
    Public Sub AddUnderAnExistingNameUpdatesThatPreset()
        Dim html As String = server.PostBack(Page, server.GetPage(Page), "ScanPart$TemplateName", "Color (JPEG)", "ScanPart$Resolution", "600", "ScanPart$AddBtm", "Add")
        Dim stored = StoredPresets(Login(html))
        ' Adding under an existing name changes that row's values in place, so the set of names
        ' stays the same.
        Assert.Equal(defaults, stored.Keys.ToArray())
        Assert.Equal("600", stored("Color (JPEG)")("resolution"))
    End Sub

    <Fact>
    Public Sub AddWithABlankNameAlertsAndSavesNothing()
        Dim page1 As String = server.GetPage(Page)
        Dim before As String = File.ReadAllText(settings)
        ' A name of only spaces counts as blank. The page alerts and the settings file stays
        ' byte-for-byte unchanged.
        Dim html As String = server.PostBack(Page, page1, "ScanPart$TemplateName", "  ", "ScanPart$AddBtm", "Add")
        Assert.Contains("alert(""Enter all required items."")", html)
        Assert.Equal(before, File.ReadAllText(settings))
    End Sub

    <Fact>
    Public Sub DeleteRemovesPresetsAndKeepsTheLastOne()
        Dim html As String = server.PostBack(Page, server.GetPage(Page), "ScanPart$TemplateName", "Color (JPEG)", "ScanPart$DeleteBtm", "Delete")
        Assert.Equal({defaults(0), defaults(2)}, Presets(html))
        ' With two presets left, the Delete button stays enabled.
        Assert.DoesNotContain("disabled=""disabled"" id=""ScanPart_DeleteBtm""", html)
        html = server.PostBack(Page, html, "ScanPart$TemplateName", "Duplex (PDF)", "ScanPart$DeleteBtm", "Delete")
        Assert.Equal({defaults(0)}, Presets(html))
        Assert.Equal({defaults(0)}, StoredPresets(Login(html)).Keys.ToArray())
        ' Once one preset is left, the Delete button is rendered disabled, and the stored rows
        ' agree with the list.
        Assert.Contains("disabled=""disabled"" id=""ScanPart_DeleteBtm""", html)
    End Sub

    <Fact>
    Public Sub DeleteOfAnUnknownNameReloadsTheChosenPreset()
        Dim html As String = Choose(server.GetPage(Page), "Duplex (PDF)")
        ' The preset to delete is named by the TemplateName field, not by the list. A name that
        ' matches nothing removes nothing.
        html = server.PostBack(Page, html, "ScanPart$TemplateName", "Nothing like it", "ScanPart$DeleteBtm", "Delete")
        Assert.Equal(defaults, Presets(html))
        Assert.Equal("Duplex (PDF)", Field(html, "TemplateName"))
        ' Instead, the detail is reloaded from the chosen preset, Duplex (PDF), whose save type is
        ' 4.
        Assert.Equal("4", Field(html, "SaveType"))
    End Sub

    <Fact>
    Public Sub CancelReloadsTheChosenPreset()
        Dim html As String = Choose(server.GetPage(Page), "Color (JPEG)")
        ' Cancel drops the typed name and resolution and shows the chosen preset's stored values
        ' again.
        html = server.PostBack(Page, html, "ScanPart$TemplateName", "scratch", "ScanPart$Resolution", "100", "ScanPart$SaveCancelBtm", "Cancel")
        Assert.Equal("Color (JPEG)", Field(html, "TemplateName"))
        Assert.Equal("300", Field(html, "Resolution"))
    End Sub

    <Fact>
    Public Sub TheLastChosenPresetIsSelectedOnTheNextVisit()
        server.PostBack(Page, server.GetPage(Page), "__EVENTTARGET", "ScanPart$selTemp", "ScanPart$selTemp", "Duplex (PDF)",
                        "ScanPart$Site", "/sites/scan", "ScanPart$FileName", "invoice", "ScanPart$Checkin", "on", "ScanPart$Password", "secret")
        Dim trace As String = Path.Combine(server.TraceDir, "ScandAllWPS.log")
        ' The trace length is noted now, so the password check below looks only at trace text
        ' written by the next visit.
        Dim traced As Integer = File.ReadAllText(trace).Length
        Dim html As String = server.GetPage(Page)
        Assert.Equal("Duplex (PDF)", Field(html, "selTemp"))
        Assert.Equal("4", Field(html, "SaveType"))
        ' The site, file name and check-in are kept with the preset; the password is not.
        Assert.Equal("/sites/scan", Field(html, "Site"))
        Assert.Equal("invoice", Field(html, "FileName"))
        Assert.Equal("on", Field(html, "Checkin"))
        ' The trace line for the password ends right after "=", so the next visit saw an empty
        ' password.
        Assert.Contains("m_strPassword=" & Environment.NewLine, File.ReadAllText(trace).Substring(traced))
    End Sub

    <Fact>
    Public Sub PartPropertiesChangeTheScript()
        ' Variant.aspx is a copy of Default.aspx with three part properties changed. It is served
        ' from the same web root.
        File.WriteAllText(Path.Combine(server.WebRoot, "Variant.aspx"), File.ReadAllText(Path.Combine(server.WebRoot, "Default.aspx")) _
            .Replace("ScandAll_PRO_and_PRO_Lite", "ScandAll_PRO_Lite_only").Replace("DebugMsg=""false""", "DebugMsg=""true""").Replace("SiteBrowse=""false""", "SiteBrowse=""true"""))
        ' Each row holds a page, the expected value of the connector-creation condition, the
        ' expected condition under Case 92, and the expected onclick handler of the site button.
        For Each pair In {({"/Default.aspx", "true", "False", "selectSiteScanPart()"}), ({"/Variant.aspx", "false", "True", "selectSiteScanPart2()"})}
            Dim html As String = server.GetPage(pair(0))
            Assert.Matches("If " & pair(1) & " Then\s+Set m_objConnScanPart = CreateObject\(""ScandAllSPSConnector.ConnectTahoe""\)", html)
            Assert.Contains("If IsNull(m_objConnScanPart) And true Then", html)
            Assert.Matches("Case 92\s+If " & pair(2) & " Then", html)
            Assert.Contains("onclick=""" & pair(3) & """", html)
        Next
    End Sub

    <Fact>
    Public Sub HelpOpensTheServedHelpPage()
        ' The help path is taken from the rendered script and then fetched from the same server,
        ' so it must point at a served file.
        Dim helpPath As String = Regex.Match(server.GetPage(Page), "m_strHelpPath = ""([^""]*)""").Groups(1).Value
        Assert.Equal("/wpresources/ScandAllWPS/en/WPSHELP.htm", helpPath)
        Assert.Contains("Scan web part help", server.GetPage(helpPath))
    End Sub

    <Fact>
    Public Sub ScriptNamesTheRenderedControlsAndHost()
        Dim html As String = server.GetPage(Page)
        ' Every name the script looks up through document.all must exist as a name or id in the
        ' rendered HTML. Each name is checked once.
        Dim named = Regex.Matches(html, "document\.all\(""([^""]+)""\)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).Distinct().ToList()
        Assert.NotEmpty(named)
        For Each name In named
            Assert.Matches("(name|id)=""" & Regex.Escape(name) & """", html)
        Next
        Assert.Contains("m_objFImageScanPart.HostName = ""127.0.0.1:" & ServerFixture.Port & """", html)
    End Sub

    <Fact>
    Public Sub TraceIsWrittenToTheTraceFolder()
        server.GetPage(Page)
        ' A single visit must write the init trace into the folder set through
        ' ScandAllPRO_SPS_trcdir.
        Assert.Contains("WebPart1_Init() start", File.ReadAllText(Path.Combine(server.TraceDir, "ScandAllWPS.log")))
    End Sub

    <Fact>
    Public Sub MySitePageDefaultsToThePersonalSite()
        Dim html As String = server.GetPage("/MySite/Default.aspx")
        ' The personal site is named by the login's part after the last backslash.
        Dim user As String = Login(html).Split("\"c).Last()
        Assert.Contains(".value = ""/personal/" & user & """", html)
        ' On the ordinary page the site field defaults to the root, "/".
        Assert.Contains(".value = ""/""", server.GetPage(Page))
    End Sub
End Class
