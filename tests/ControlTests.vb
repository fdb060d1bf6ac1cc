Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Drives the test site through Browser, picking one cookie job per scenario, and checks the HTML,
''' script and XAML that the DynamicXaml and LeftMenu controls produce.
''' </summary>
Public Class ControlTests
    Implements IClassFixture(Of SiteFixture)

    ''' <summary>
    ''' xUnit builds one SiteFixture for the whole class, so every test here talks to the same
    ''' running site; separate Browser objects keep their sessions apart.
    ''' </summary>
    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
    End Sub

    ''' <summary>
    ''' Pulls the source param's value out of the rendered object tag and HTML-decodes it, so
    ''' &amp;amp; in the query string becomes &amp; again; with no match it returns an empty string.
    ''' </summary>
    Private Shared Function XamlSource(ByVal html As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(html, "<param name=""source"" value=""([^""]*)""").Groups(1).Value)
    End Function

    <Fact>
    Public Sub XamlCodeIsServedOnceFromTheSourceUrl()
        Dim browser As New Browser(site, "XamlCode")
        Dim source As String = XamlSource(browser.GetText("Canvas.aspx"))
        ' The source URL is absolute, keeps the page's own query string, and adds RenderXaml and
        ' the key under which the control stored its XAML.
        Assert.Equal(site.BaseUrl & "Canvas.aspx?RenderXaml=True&key=xaml_Canvas1", source)
        Assert.Equal("<Canvas x:Name='fromCode' />", browser.GetText(source))
        ' A second fetch of the same URL gets an empty body, so the stored XAML is handed out only
        ' once.
        Assert.Equal("", browser.GetText(source))
        source = XamlSource(browser.GetText("Canvas.aspx?page=2"))
        ' With page=2 already present, the extra parameters are joined with & rather than ?.
        Assert.Equal(site.BaseUrl & "Canvas.aspx?page=2&RenderXaml=True&key=xaml_Canvas1", source)
        Assert.Equal("<Canvas x:Name='fromCode' />", browser.GetText(source))
        browser = New Browser(site, "Session")
        ' The Session job stores a value under the key other; asking for that key as XAML must
        ' give an empty body.
        Assert.Equal("", browser.GetText("Canvas.aspx?RenderXaml=True&key=other"))
    End Sub

    <Fact>
    Public Sub BlankCanvasHasTheControlsSizeAndBackground()
        Dim browser As New Browser(site, "Blank")
        Dim xaml As String = browser.GetText(XamlSource(browser.GetText("Canvas.aspx")))
        ' A blank canvas is a Canvas with Width 320 and Height 240 and, unless BackColor is set, a
        ' white background.
        Assert.Contains("Width='320' Height='240'", xaml)
        Assert.Contains("Background = '#FFFFFFFF'", xaml)
        browser = New Browser(site, "BlankColored")
        ' BackColor ARGB 255,16,32,48 comes out as #FF102030, each channel written as two hex
        ' digits.
        Assert.Contains("Background = '#FF102030'", browser.GetText(XamlSource(browser.GetText("Canvas.aspx"))))
    End Sub

    <Fact>
    Public Sub DrawingEmitsEscapedCreateXamlCalls()
        Dim html As String = New Browser(site, "Drawing").GetText("Canvas.aspx")
        Assert.Contains("CreateXaml('Canvas1','\u003cLine X1=\""0\"" Y1=\""0\"" X2=\""10\"" Y2=\""20\""  Stroke=\""Red\"" Canvas.Left=\""1\"" Canvas.Top=\""2\"" /\u003e','');", html)
        ' Shapes drawn into a layer pass the layer's name as the third argument.
        Assert.Matches("CreateXaml\('Canvas1','\\u003cRectangle [^']*x:Name=\\""rect\\""[^']*Canvas.Left=\\""3\\"" Canvas.Top=\\""4\\"" /\\u003e','layer'\);", html)
        Assert.Matches("CreateXaml\('Canvas1','[^']*\\u003cImageBrush ImageSource=\\""pic.ashx\?id=1\\u0026amp;w=8\\""[^']*','layer'\);", html)
        Assert.Contains("x:Name=\""ell\"" Width=\""50\"" Height=\""60\""", html)
        ' DrawString text is entity-escaped for XAML (&apos;, &lt;, &gt;, &amp;, &quot;) before
        ' the JavaScript escaping is applied.
        Assert.Contains("\u003cTextBlock Text=\""Tom\u0026apos;s \u0026lt;b\u0026gt; \u0026amp; \u0026quot;x\u0026quot;\"" Width=\""100\""", html)
    End Sub

    <Fact>
    Public Sub CommandsAreScheduledLaterOnAFullPageThanInAnAsyncPostback()
        Dim browser As New Browser(site, "Commands")
        Dim calls As String() = {
            "ClearXaml('Canvas1','layer');",
            "SetValue('Canvas1','rect','Opacity','0.5');",
            "PlayAnimation('Canvas1','spin','rect');",
            "PlayAnimation2('Canvas1','spin','rect',true,'Forever');",
            "ResetAnimation('Canvas1','spin');",
            "AddHandler('Canvas1','rect','MouseEnter','Entered');",
            "RemoveHandler('Canvas1','rect','MouseEnter','Entered');"}
        For Each pair As KeyValuePair(Of String, String) In {
                New KeyValuePair(Of String, String)("500", browser.GetText("Canvas.aspx")),
                New KeyValuePair(Of String, String)("1", browser.PartialPostback(""))}
            For Each js As String In calls
                ' Each command is wrapped in its own a_ function holding exactly that call and is
                ' then started by setTimeout; the groups capture the defined name, the scheduled
                ' name and the delay.
                Dim m As Match = Regex.Match(pair.Value, "function (a_\w+)\(\) \{" & Regex.Escape(js) & "\}\s+setTimeout\(' (\w+)\(\);',(\d+)\);")
                Assert.True(m.Success, js)
                ' The scheduled function must be the one just defined.
                Assert.Equal(m.Groups(1).Value, m.Groups(2).Value)
                ' The delay is 500 ms on a full page load and 1 ms in an async postback; the
                ' Commands job runs on both requests, so both must carry every call.
                Assert.Equal(pair.Key, m.Groups(3).Value)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ClickPostbackRaisesOnMouseLeftButtonDown()
        Dim browser As New Browser(site, "Click")
        Dim html As String = browser.GetText("Canvas.aspx")
        ' Registering a click wires MouseLeftButtonDown to a client PartialPostback function that
        ' posts back UpdatePanel1.
        Assert.Contains("AddHandler('Canvas1','rect','MouseLeftButtonDown','PartialPostback');", html)
        Assert.Contains("function PartialPostback(sender,e) {", html)
        Assert.Contains("__doPostBack('UpdatePanel1','')", html)
        ' The hidden value name,x,y,absX,absY reaches OnMouseLeftButtonDown as rect, 3, 4, 30 and
        ' 40.
        Assert.Contains("OnMouseLeftButtonDown rect 3 4 30 40", browser.PartialPostback("rect,3,4,30,40"))
        ' Without an UpdatePanelID the registration throws, and the page puts this message before
        ' the | it uses to join both messages.
        Assert.Contains("使用AddOnMouseLeftButtonDownEventHandler指令必須設定UpdatePabelID屬性|", New Browser(site, "NoPanel").GetText("Canvas.aspx"))
    End Sub

    <Fact>
    Public Sub DragDropPostbackRaisesOnDragDrop()
        Dim browser As New Browser(site, "Drag")
        Dim html As String = browser.GetText("Canvas.aspx")
        Assert.Contains("SupportDragDrop('Canvas1','rect');", html)
        ' Drag support also sets the element's Cursor to Hand, and DiscourageDragDrop sets it back
        ' to Default.
        Assert.Contains("SetValue('Canvas1','rect','Cursor','Hand');", html)
        Assert.Contains("DiscourageDragDrop('Canvas1','old');", html)
        Assert.Contains("SetValue('Canvas1','old','Cursor','Default');", html)
        Assert.Contains("function PartialPostback_DragDrop(sender,e) {", html)
        ' A fourth hidden field of DragDrop selects OnDragDrop instead of the click event, which
        ' passes name, x and y.
        Assert.Contains("OnDragDrop rect 120 80", browser.PartialPostback("rect,120,80,DragDrop"))
        ' The SupportDragDrop failure is the message after the |.
        Assert.Contains("|使用SupportDragDrop指令必須設定UpdatePabelID屬性", New Browser(site, "NoPanel").GetText("Canvas.aspx"))
    End Sub

    <Fact>
    Public Sub CallbacksAnswerTheHandlersJavaScript()
        Dim browser As New Browser(site, "Callback")
        Dim html As String = browser.GetText("Canvas.aspx")
        Assert.Contains("function OnClientMouseDownCanvas1(sender,e) {", html)
        ' The generated handler passes ,MouseDown as part of its callback argument and names
        ' ClientReceiver as the function that takes the answer.
        Assert.Contains(",MouseDown',ClientReceiver,null,", html)
        ' Without Singleline, .* stops at the end of the line, so no empty argument may appear in
        ' the rest of that function's first line.
        Assert.DoesNotContain(",,", Regex.Match(html, "function OnClientMouseDownCanvas1.*").Value)
        For Each pair As String() In {New String() {"MouseDown", "down"}, New String() {"MouseMove", "move"}}
            ' This is a raw callback post carrying the view state from the page, Canvas1 as the
            ' target and the argument name,x,y,event.
            Dim answer As String = browser.Post("Canvas.aspx", New Dictionary(Of String, String) From {
                {"__VIEWSTATE", Browser.Field(html, "__VIEWSTATE")},
                {"__CALLBACKID", "Canvas1"},
                {"__CALLBACKPARAM", "rect,5,6," & pair(0)}})
            ' The answer is 0| followed by the script the page's handler set in JavaScriptToDo,
            ' for example down('rect',5,6).
            Assert.Equal("0|" & pair(1) & "('rect',5,6)", answer)
        Next
    End Sub

    <Fact>
    Public Sub GetXamlTemplateReadsAFileBesideThePage()
        ' The template file's text is shown through the page's Result label.
        Assert.Contains("<Canvas x:Name=""fromTemplate"" />", New Browser(site, "Template").GetText("Canvas.aspx"))
    End Sub

    <Fact>
    Public Sub ClientScriptIsServedAndDefinesEveryFunctionCalled()
        Dim browser As New Browser(site, "")
        Dim script As String = ""
        ' Loads every WebResource.axd script the page references and keeps the one that defines
        ' CreateXaml; if none does, script stays empty and the asserts below fail.
        For Each m As Match In Regex.Matches(browser.GetText("Canvas.aspx"), "src=""(/WebResource\.axd\?[^""]*)""")
            Dim text As String = browser.GetText(WebUtility.HtmlDecode(m.Groups(1).Value))
            If text.Contains("function CreateXaml(") Then script = text
        Next
        ' Every client function that the emitted calls use must be defined in that script.
        For Each name As String In {"CreateXaml", "ClearXaml", "SetValue", "PlayAnimation", "PlayAnimation2", "ResetAnimation", "AddHandler", "RemoveHandler", "SupportDragDrop", "DiscourageDragDrop"}
            Assert.Contains("function " & name & "(", script)
        Next
    End Sub

    <Fact>
    Public Sub LeftMenuHasAFixedSizeItsSoundsAndServesItsXaml()
        Dim browser As New Browser(site, "")
        Dim html As String = browser.GetText("LeftMenu.aspx")
        ' The menu renders as a Silverlight object with a fixed size of 175 by 367 pixels.
        Assert.Contains("<object id=""Menu1"" type=""application/x-silverlight"" style=""height:367px;width:175px;"">", html)
        Assert.Contains("function LeftMenu_ItemClick(sender, e)", html)
        Dim xaml As String = browser.GetText(XamlSource(html))
        Assert.Contains("ImageSource=""menu-back.png""", xaml)
        ' The XAML's MediaElements load their sounds from the page itself through RenderSound1 and
        ' RenderSound2.
        Assert.Contains("Source=""" & site.BaseUrl & "LeftMenu.aspx?RenderSound1=True""", xaml)
        Assert.Contains("Source=""" & site.BaseUrl & "LeftMenu.aspx?RenderSound2=True""", xaml)
        ' Each sound URL must return the mp3 file byte for byte.
        Assert.Equal(File.ReadAllBytes(Path.Combine(site.Root, "src", "My", "dong.mp3")), browser.GetBytes("LeftMenu.aspx?RenderSound1=True"))
        Assert.Equal(File.ReadAllBytes(Path.Combine(site.Root, "src", "My", "Pop_up.mp3")), browser.GetBytes("LeftMenu.aspx?RenderSound2=True"))
        ' An existing query string still yields the menu XAML with its MediaElement.
        Assert.Contains("<MediaElement", browser.GetText(XamlSource(browser.GetText("LeftMenu.aspx?page=2"))))
        browser = New Browser(site, "Session")
        ' This request runs the Session job, which stores other in the session before LeftMenu is
        ' asked for that key.
        browser.GetText("Canvas.aspx")
        Assert.Equal("", browser.GetText("LeftMenu.aspx?RenderXaml=True&key=other"))
    End Sub

End Class
