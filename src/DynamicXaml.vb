Imports Microsoft.VisualBasic
Imports Microsoft.Web.Preview.UI.Controls
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.ComponentModel
Imports System.ComponentModel.Design

''' <summary>
''' Hosts Silverlight content by extending the preview Xaml control, serving its XAML through a
''' request back to the same page and sending drawing, animation and event-wiring commands to the
''' browser as deferred JavaScript. In PreRender the XAML, taken from XamlCode or a generated blank
''' canvas, is stored in Session under "xaml_" plus the ClientID, and XamlUrl is pointed at the page
''' with RenderXaml=True; Load answers that request by writing the Session entry as plain text and
''' ending the response. Mouse events return two ways: ICallbackEventHandler callbacks, whose
''' handlers may set JavaScriptToDo for the browser to run, and UpdatePanel partial postbacks that
''' carry coordinates in a hidden field parsed during Load. Every drawing helper builds a XAML
''' fragment or script call and goes through DoAsnycJavaScript, which needs a ScriptManager on the
''' page.
''' </summary>
<ToolboxData("<{0}:DynamicXaml runat=server></{0}:DynamicXaml>")>  _
<DefaultProperty("Text"), _
DefaultEvent("OnMouseLeftButtonDown")> Public Class DynamicXaml
    Inherits Microsoft.Web.Preview.UI.Controls.Xaml
    Implements System.Web.UI.ICallbackEventHandler
    ''' <summary>
    ''' Raised from RaiseCallbackEvent; the ByRef JavaScriptToDo lets a handler hand back script
    ''' that GetCallbackResult returns and ClientReceiver runs in the browser.
    ''' </summary>
    Public Event OnClientMouseDown(ByVal sender As String, ByVal x As Integer, ByVal y As Integer, ByRef JavaScriptToDo As String)
    Public Event OnClientMouseMove(ByVal sender As String, ByVal x As Integer, ByVal y As Integer, ByRef JavaScriptToDo As String)
    ''' <summary>
    ''' Raised from Load on a partial postback; x and y are relative to the clicked element, absX
    ''' and absY come from getPosition(null), the plugin root.
    ''' </summary>
    Public Event OnMouseLeftButtonDown(ByVal ElementName As String, ByVal x As Integer, ByVal y As Integer, ByVal absX As Integer, ByVal absY As Integer)
    ''' <summary>
    ''' Raised from Load when the hidden field's fourth item is "DragDrop"; the coordinates come
    ''' from getPosition(null).
    ''' </summary>
    Public Event OnDragDrop(ByVal ElementName As String, ByVal x As Integer, ByVal y As Integer)


    ''' <summary>
    ''' Handler name attached by AddOnMouseLeftButtonDownEventHandler; it matches the
    ''' PartialPostback function that Load registers when the UpdatePanel is found.
    ''' </summary>
    Public ReadOnly Property GetOnMouseLeftButtonDown As String
        Get
            Return "PartialPostback"
        End Get

    End Property
    ''' <summary>
    ''' Names the per-instance client function written in PreRender; the ClientID suffix keeps
    ''' several controls on one page apart, e.g. "OnClientMouseDownCanvas1".
    ''' </summary>
    Public ReadOnly Property GetOnClientMouseDownEventReference As String
        Get
            Return "OnClientMouseDown" & Me.ClientID
        End Get

    End Property
    Public ReadOnly Property GetOnClientMouseMoveEventReference As String
        Get
            Return "OnClientMouseMove" & Me.ClientID
        End Get

    End Property
    ''' <summary>
    ''' ASP.NET calls this after RaiseCallbackEvent, so it returns whatever a handler stored there;
    ''' with no handler it returns Nothing.
    ''' </summary>
    Public Function GetCallbackResult() As String Implements System.Web.UI.ICallbackEventHandler.GetCallbackResult
        Return JavaScriptToDo
    End Function
    ''' <summary>
    ''' Written only through the ByRef argument of the client mouse events and read back by
    ''' GetCallbackResult within the same callback request.
    ''' </summary>
    Private JavaScriptToDo As String
    Public Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements System.Web.UI.ICallbackEventHandler.RaiseCallbackEvent

        ' Expects "name,x,y,type" as built in PreRender, e.g. "Ellipse1,120,45,MouseDown" gives
        ' ElementName "Ellipse1", x 120, y 45; fewer than four items raise an index error and
        ' non-numeric coordinates fail the implicit Integer conversion.
        Dim arr() As String = Split(eventArgument, ",")
        Dim ElementName As String = arr(0)
        Dim x As Integer = arr(1)
        Dim y As Integer = arr(2)
        Dim eventType As String = arr(3)

        ' Any other type raises nothing and leaves JavaScriptToDo as it was.
        If eventType = "MouseDown" Then
            RaiseEvent OnClientMouseDown(ElementName, x, y, JavaScriptToDo)
        ElseIf eventType = "MouseMove" Then
            RaiseEvent OnClientMouseMove(ElementName, x, y, JavaScriptToDo)
        Else

        End If


    End Sub



    ''' <summary>
    ''' The getter writes False into ViewState when the key is absent, so the Boolean conversion on
    ''' return never sees Nothing.
    ''' </summary>
    Public Property BlankCanvas() As Boolean
        Get
            If ViewState("BlankCanvas") Is Nothing Then
                ViewState("BlankCanvas") = False
            End If
            Return ViewState("BlankCanvas")
        End Get
        Set(ByVal value As Boolean)
            ViewState("BlankCanvas") = value
        End Set
    End Property

    ''' <summary>
    ''' The converter and IDReferenceProperty let the designer offer UpdatePanel IDs; Load resolves
    ''' the value with Page.FindControl, and the drag-drop and left-button helpers throw while it is
    ''' empty.
    ''' </summary>
    <TypeConverter("System.Web.UI.Design.UpdateProgressAssociatedUpdatePanelIDConverter"), _
   DefaultValue(""), _
   IDReferenceProperty(GetType(UpdatePanel))> Public Property UpdatePanelID() As String
        Get
            Return ViewState("UpdatePanelID")
        End Get
        Set(ByVal value As String)
            ViewState("UpdatePanelID") = value
        End Set
    End Property
    ''' <summary>
    ''' Kept in ViewState so it survives postbacks; PreRender copies it into Session, where the
    ''' RenderXaml request reads it.
    ''' </summary>
    Public Property XamlCode() As String
        Get
            Return ViewState("XamlCode")
        End Get
        Set(ByVal value As String)
            ViewState("XamlCode") = value
        End Set
    End Property
    Protected Overrides Sub RenderContents(ByVal writer As System.Web.UI.HtmlTextWriter)



        MyBase.RenderContents(writer)
    End Sub



    ''' <summary>
    ''' Handles three jobs in order: serving stored XAML, emitting partial-postback scripts, and
    ''' raising the server events carried by a postback.
    ''' </summary>
    Private Sub DynamicXaml_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The plugin fetches XamlUrl from PreRender, which targets this same page; ending the
        ' response here keeps the page's HTML out of the XAML body.
        If Page.Request.QueryString("RenderXaml") = "True" Then
            'this page is render xaml code
            Page.Response.Clear()
            Page.Response.ContentType = "text/plain"
            ' Only keys with the "xaml_" prefix are read; the entry is cleared after writing, so
            ' each stored XAML is served once and a repeat fetch gets an empty body.
            If Left(Page.Request("key"), 5) = "xaml_" Then
                Page.Response.Write(Page.Session(Page.Request("key")))
                Page.Session(Page.Request("key")) = Nothing
            End If
            Page.Response.End()
        End If
        If UpdatePanelID <> "" Then
            Dim UpdatePanel1 As UpdatePanel = Page.FindControl(Me.UpdatePanelID)

            If Not UpdatePanel1 Is Nothing Then
                ' The hidden field is filled just before the postback and cleared right after, so
                ' a later ordinary postback does not raise the event again.
                Page.ClientScript.RegisterHiddenField("DynamicXamlWebControl_PartialPostback_Hidden", "")
                Dim JS As String = ""
                JS += vbNewLine + "function PartialPostback(sender,e) {"
                ' Packs five items: name, element-relative x and y, then root-relative x and y,
                ' read by position further down.
                JS += vbNewLine + "    $get('DynamicXamlWebControl_PartialPostback_Hidden').value=sender.name+','+e.getPosition(sender).x+','+e.getPosition(sender).y+','+e.getPosition(null).x+','+e.getPosition(null).y;"
                JS += vbNewLine + "    " + Page.ClientScript.GetPostBackEventReference(UpdatePanel1, "") & ";"
                JS += vbNewLine + "    $get('DynamicXamlWebControl_PartialPostback_Hidden').value='';"
                JS += vbNewLine + "}"
                ' The key is fixed, and ClientScriptManager keeps only the first script registered
                ' under a given type and key, so with several instances one copy of the function
                ' is emitted.
                Page.ClientScript.RegisterStartupScript(GetType(String), "DynamicXamlWebControl_PartialPostback", JS, True)
            End If
            If Not UpdatePanel1 Is Nothing Then
                Dim JS As String = ""
                JS += vbNewLine + "function PartialPostback_DragDrop(sender,e) {"
                ' Packs four items ending in the literal "DragDrop", which the check below uses to
                ' pick the drag-drop branch.
                JS += vbNewLine + "    $get('DynamicXamlWebControl_PartialPostback_Hidden').value=sender.name+','+e.getPosition(null).x+','+e.getPosition(null).y+',DragDrop';"
                JS += vbNewLine + "    " + Page.ClientScript.GetPostBackEventReference(UpdatePanel1, "") & ";"
                JS += vbNewLine + "    $get('DynamicXamlWebControl_PartialPostback_Hidden').value='';"
                JS += vbNewLine + "}"
                Page.ClientScript.RegisterStartupScript(GetType(String), "DynamicXamlWebControl_PartialPostback_DragDrop", JS, True)
            End If

        End If
        ' Runs on every load; the field has a value only when one of the functions above started
        ' the postback.
        If Page.Request("DynamicXamlWebControl_PartialPostback_Hidden") <> "" Then
            Dim tmpArr() As String
            tmpArr = Split(Page.Request("DynamicXamlWebControl_PartialPostback_Hidden"), ",")
            ' "Rect1,30,40,DragDrop" raises OnDragDrop("Rect1", 30, 40); "Rect1,5,6,130,140" has
            ' "130" as its fourth item and raises OnMouseLeftButtonDown, with each string item
            ' converted implicitly to Integer.
            If tmpArr(3) = "DragDrop" Then
                RaiseEvent OnDragDrop(tmpArr(0), tmpArr(1), tmpArr(2))
            Else
                RaiseEvent OnMouseLeftButtonDown(tmpArr(0), tmpArr(1), tmpArr(2), tmpArr(3), tmpArr(4))
            End If
        End If
    End Sub


    ''' <summary>
    ''' When XamlCode is set and BlankCanvas is True, the blank canvas runs second and overwrites
    ''' the same Session entry.
    ''' </summary>
    Private Sub DynamicXaml_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If XamlCode <> "" Then

            ' For "/Draw.aspx" with no query this appends "?RenderXaml=True&key=xaml_Ctl1"; for
            ' "/Draw.aspx?id=3" it appends "&RenderXaml=True&key=xaml_Ctl1", so the existing query
            ' is kept.
            XamlUrl = Page.Request.Url.AbsoluteUri & IIf(Page.Request.Url.Query = "", "?", "&") & "RenderXaml=True&key=xaml_" & Me.ClientID
            Page.Session("xaml_" & Me.ClientID) = XamlCode

        End If
        If BlankCanvas Then

            XamlUrl = Page.Request.Url.AbsoluteUri & IIf(Page.Request.Url.Query = "", "?", "&") & "RenderXaml=True&key=xaml_" & Me.ClientID
            Dim tmpxamlcode As String = ""
            tmpxamlcode += vbNewLine + "<Canvas "
            tmpxamlcode += vbNewLine + vbTab + "xmlns='http://schemas.microsoft.com/client/2007'"
            tmpxamlcode += vbNewLine + vbTab + "xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml'"
            ' Unit.Value is written without its unit type, so a Width of 300px becomes
            ' Width='300'.
            tmpxamlcode += vbNewLine + vbTab + "Width='" & Me.Width.Value & "' Height='" & Me.Height.Value & "'"
            tmpxamlcode += vbNewLine + vbTab + "x:Name='Page'"
            ' An empty BackColor gives opaque white; otherwise ToArgb's value is written as
            ' AARRGGBB hex, e.g. Color.Red gives "#FFFF0000".
            If Me.BackColor.IsEmpty Then
                tmpxamlcode += vbNewLine + vbTab + " Background = '#FFFFFFFF' "
            Else
                tmpxamlcode += vbNewLine + vbTab + " Background = '#" & Hex(Me.BackColor.ToArgb()) & "' "
            End If
            tmpxamlcode += vbNewLine + "/>"
            Page.Session("xaml_" & Me.ClientID) = tmpxamlcode
        End If

        ' The returned call string uses "para" as its argument expression, which the Replace calls
        ' below swap for a client-side expression; ClientReceiver receives the callback result.
        Dim js1 As String = Page.ClientScript.GetCallbackEventReference(Me, "para", "ClientReceiver", "null")
        Dim script As String
        script = vbNewLine
        ' setTimeout with a string argument evaluates the callback result as script outside the
        ' callback's own call stack.
        script += "function ClientReceiver(dat)     { setTimeout(dat,1); }" & vbNewLine
        Dim script1 As String
        Dim script2 As String
        ' Builds "name,x,y,MouseDown" from root-relative coordinates, the exact shape
        ' RaiseCallbackEvent splits.
        script1 = Replace(js1, "para", "sender.Name+','+e.getPosition(null).x+','+e.getPosition(null).y+',MouseDown'")
        script2 = Replace(js1, "para", "sender.Name+','+e.getPosition(null).x+','+e.getPosition(null).y+',MouseMove'")
        script += "function OnClientMouseDown" & Me.ClientID & "(sender,e) {" + script1 + "}" & vbNewLine
        script += "function OnClientMouseMove" & Me.ClientID & "(sender,e) {" + script2 + "}" & vbNewLine
        ' The key includes the ClientID, so each instance registers its own pair of functions,
        ' unlike the fixed keys used in Load.
        Page.ClientScript.RegisterStartupScript(GetType(String), "DynamicXamlWebControl" & Me.ClientID, script, True)
        Page.ClientScript.RegisterClientScriptResource(Me.GetType(), "EvleNex.EvleNexSilverlightUtil.js")
    End Sub
    ''' <summary>
    ''' Lays the text out with WPF formatting at origin (0,0), converts the glyph outlines to
    ''' geometry, flattens curves into line segments and returns the path markup string used as a
    ''' Path's Data; the culture is fixed to zh-tw.
    ''' </summary>
    Public Function GetTextPathData(Text As String, FontFamilyName As String, FontSize As Integer) As String
        Dim typeface As New System.Windows.Media.Typeface( _
          New System.Windows.Media.FontFamily(FontFamilyName), _
          System.Windows.FontStyles.Normal, _
          System.Windows.FontWeights.Normal, _
          System.Windows.FontStretches.Normal)
        Dim origin As New System.Windows.Point(0, 0)
        Dim formattedText As System.Windows.Media.FormattedText = New System.Windows.Media.FormattedText( _
               Text, New System.Globalization.CultureInfo("zh-tw"), _
               System.Windows.FlowDirection.LeftToRight, typeface, _
               FontSize, System.Windows.Media.Brushes.Black)
        Dim geometry As System.Windows.Media.Geometry = formattedText.BuildGeometry(origin)
        Dim pathGeometry As System.Windows.Media.PathGeometry = geometry.GetFlattenedPathGeometry

        Return pathGeometry.ToString()

    End Function
    Public Function GetXamlTemplate(ByVal filename As String) As String
        ' The file is read from the folder of the requested page's physical path, with filename
        ' appended after a backslash.
        Return My.Computer.FileSystem.ReadAllText(IO.Path.GetDirectoryName(Page.Request.PhysicalPath) & "\" & filename)
    End Function
    ''' <summary>
    ''' Line breaks are stripped so the fragment becomes one line inside a single-quoted script
    ''' argument; an empty third argument is passed as the canvas name.
    ''' </summary>
    Public Sub CreateXamlElement(ByVal XamlCode As String)
        XamlCode = Replace(XamlCode, vbLf, "")
        XamlCode = Replace(XamlCode, vbCr, "")

        DoAsnycJavaScript("CreateXaml('" & Me.ClientID & "','" & EscapeJs(XamlCode) & "','');")

    End Sub
    Public Sub CreateXamlElement(ByVal XamlCode As String, CanvasName As String)
        XamlCode = Replace(XamlCode, vbLf, "")
        XamlCode = Replace(XamlCode, vbCr, "")
        DoAsnycJavaScript("CreateXaml('" & Me.ClientID & "','" & EscapeJs(XamlCode) & "','" & EscapeJs(CanvasName) & "');")

    End Sub
    ''' <summary>
    ''' The default empty CanvasName is passed to ClearXaml as ''.
    ''' </summary>
    Public Sub ClearCanvas(Optional CanvasName As String = "")
        DoAsnycJavaScript("ClearXaml('" & Me.ClientID & "','" & EscapeJs(CanvasName) & "');")

    End Sub
    ''' <summary>
    ''' Wraps the script in a function named from a new GUID, with hyphens turned into underscores
    ''' so the name is a valid identifier, then schedules it with setTimeout.
    ''' </summary>
    Public Sub DoAsnycJavaScript(ByVal js As String)
        ' Built from Rnd and the current ticks so separate calls get distinct registration keys
        ' and none is dropped as a duplicate.
        Dim key As String = Guid.Empty.ToString & Rnd() & Now.Ticks
        Dim funcId As Guid = Guid.NewGuid()
        Dim script As String = "function a_" & Replace(funcId.ToString(), "-", "_") & "() "
        script &= "{"
        script &= js
        script &= "}"
        ' On a full page load the call waits 500 ms; during an async postback it runs after 1 ms.
        If Not ScriptManager.GetCurrent(Page).IsInAsyncPostBack Then
            script = script & vbNewLine & "setTimeout(' a_" & Replace(funcId.ToString(), "-", "_") & "();',500);"
        Else
            script = script & vbNewLine & "setTimeout(' a_" & Replace(funcId.ToString(), "-", "_") & "();',1);"
        End If
        ' ScriptManager's overload is used so the script is also delivered during UpdatePanel
        ' partial postbacks.
        ScriptManager.RegisterStartupScript(Page, GetType(String), _
            key, _
           script, _
           True)
    End Sub
    Private Shared Function EscapeJs(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                Case Else
                    Dim code As Integer = AscW(c)
                    If code < 32 OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c OrElse code = &H2028 OrElse code = &H2029 Then
                        sb.Append("\u" & code.ToString("x4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function
    Public Sub PlayAnimation(StoryboardName As String, TargetName As String)
        DoAsnycJavaScript("PlayAnimation('" & Me.ClientID & "','" & EscapeJs(StoryboardName) & "','" & EscapeJs(TargetName) & "');")
    End Sub
    Public Sub PlayAnimation(StoryboardName As String, TargetName As String, AutoReverse As Boolean, repeatBehavior As String)
        ' AutoReverse is written as a bare JavaScript true or false, while repeatBehavior goes in
        ' as an escaped string.
        DoAsnycJavaScript("PlayAnimation2('" & Me.ClientID & "','" & EscapeJs(StoryboardName) & "','" & EscapeJs(TargetName) & "'," & IIf(AutoReverse, "true", "false") & ",'" & EscapeJs(repeatBehavior) & "');")
    End Sub
    Public Sub ResetAnimation(StoryboardName As String)
        DoAsnycJavaScript("ResetAnimation('" & Me.ClientID & "','" & EscapeJs(StoryboardName) & "');")
    End Sub
    ''' <summary>
    ''' Needs UpdatePanelID because the attached handler is PartialPostback, which Load registers
    ''' only when the UpdatePanel is found; otherwise this throws.
    ''' </summary>
    Public Sub AddOnMouseLeftButtonDownEventHandler(ByVal SilverlightElementName As String)
        If UpdatePanelID <> "" Then
            [AddHandler](SilverlightElementName, "MouseLeftButtonDown", Me.GetOnMouseLeftButtonDown)
        Else
            Throw New Exception("使用AddOnMouseLeftButtonDownEventHandler指令必須設定UpdatePabelID屬性")
        End If
    End Sub
    Public Sub [AddHandler](ByVal SilverlightElementName As String, EventName As String, ByVal HandlerName As String)
        DoAsnycJavaScript("AddHandler('" & Me.ClientID & "','" & EscapeJs(SilverlightElementName) & "','" & EscapeJs(EventName) & "','" & EscapeJs(HandlerName) & "');")
    End Sub
    ''' <summary>
    ''' Schedules two separate deferred scripts, one for drag support and one for the Hand cursor;
    ''' it throws while UpdatePanelID is empty.
    ''' </summary>
    Public Sub SupportDragDrop(ByVal SilverlightElementName As String)
        If UpdatePanelID <> "" Then
            DoAsnycJavaScript("SupportDragDrop('" & Me.ClientID & "','" & EscapeJs(SilverlightElementName) & "');")
            SetProperty(SilverlightElementName, "Cursor", "Hand")

        Else
            Throw New Exception("使用SupportDragDrop指令必須設定UpdatePabelID屬性")
        End If
    End Sub

    Public Sub [RemoveHandler](ByVal SilverlightElementName As String, EventName As String, ByVal HandlerName As String)
        DoAsnycJavaScript("RemoveHandler('" & Me.ClientID & "','" & EscapeJs(SilverlightElementName) & "','" & EscapeJs(EventName) & "','" & EscapeJs(HandlerName) & "');")
    End Sub
    ''' <summary>
    ''' Unlike SupportDragDrop it does not check UpdatePanelID, and it restores the Default cursor
    ''' through a second deferred script.
    ''' </summary>
    Public Sub DiscourageDragDrop(ByVal SilverlightElementName As String)
        DoAsnycJavaScript("DiscourageDragDrop('" & Me.ClientID & "','" & EscapeJs(SilverlightElementName) & "');")
        SetProperty(SilverlightElementName, "Cursor", "Default")

    End Sub
    Public Sub SetProperty(ByVal SilverlightElementName As String, ByVal propertyName As String, ByVal Value As String)

        DoAsnycJavaScript("SetValue('" & Me.ClientID & "','" & EscapeJs(SilverlightElementName) & "','" & EscapeJs(propertyName) & "','" & EscapeJs(Value) & "');")

    End Sub
    ''' <summary>
    ''' The line is placed at its start point through Canvas.Left and Canvas.Top, with the end given
    ''' as an offset: (10,20) to (50,5) gives X2=40, Y2=-15, Left=10, Top=20.
    ''' </summary>
    Public Sub Line(x As Integer, y As Integer, x1 As Integer, y1 As Integer, Color As String)
        Dim lineXaml As String = ""
        lineXaml &= "<Line X1=""0"" Y1=""0"" X2=""" & x1 - x & """ Y2=""" & y1 - y & """ "
        lineXaml &= " Stroke=""" & Color & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(lineXaml)
    End Sub
    Public Sub Line(x As Integer, y As Integer, x1 As Integer, y1 As Integer, StrokeDashArray As String, StrokeDashOffset As Integer, Color As String)
        Dim lineXaml As String = ""
        lineXaml &= "<Line X1=""0"" Y1=""0"" X2=""" & x1 - x & """ Y2=""" & y1 - y & """ StrokeDashArray=""" & StrokeDashArray & """  StrokeDashOffset=""" & StrokeDashOffset & """ "
        lineXaml &= " Stroke=""" & Color & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(lineXaml)
    End Sub
    ''' <summary>
    ''' The fragment declares xmlns:x itself because it is parsed on its own, where x:Name would
    ''' otherwise have no namespace.
    ''' </summary>
    Public Sub Line(xName As String, x As Integer, y As Integer, x1 As Integer, y1 As Integer, StrokeDashArray As String, StrokeDashOffset As Integer, Color As String)
        Dim lineXaml As String = ""
        lineXaml &= "<Line xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" x:Name=""" & xName & """  X1=""0"" Y1=""0"" X2=""" & x1 - x & """ Y2=""" & y1 - y & """ StrokeDashArray=""" & StrokeDashArray & """  StrokeDashOffset=""" & StrokeDashOffset & """ "
        lineXaml &= " Stroke=""" & Color & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(lineXaml)
    End Sub
    ''' <summary>
    ''' Opacity defaults to 1, fully opaque; colors are written into the attributes as given.
    ''' </summary>
    Public Sub Rectangle(x As Integer, y As Integer, width As Integer, height As Integer, FillColor As String, BorderColor As String, Optional opacity As Double = 1)
        Dim xamlCode As String = ""
        xamlCode &= "<Rectangle Width=""" & width & """ Height=""" & height & """  Opacity=""" & opacity & """ "
        xamlCode &= " Fill=""" & FillColor & """ Stroke=""" & BorderColor & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(xamlCode)
    End Sub
    Public Sub Rectangle(xName As String, x As Integer, y As Integer, width As Integer, height As Integer, FillColor As String, BorderColor As String, Optional opacity As Double = 1)
        Dim xamlCode As String = ""
        xamlCode &= "<Rectangle  xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" x:Name=""" & xName & """ Width=""" & width & """ Height=""" & height & """  Opacity=""" & opacity & """ "
        xamlCode &= " Fill=""" & FillColor & """ Stroke=""" & BorderColor & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(xamlCode)
    End Sub
    ''' <summary>
    ''' Same fragment as the named overload, but passed with CanvasName so it is created inside that
    ''' canvas.
    ''' </summary>
    Public Sub Rectangle(CanvasName As String, xName As String, x As Integer, y As Integer, width As Integer, height As Integer, FillColor As String, BorderColor As String, Optional opacity As Double = 1)
        Dim xamlCode As String = ""
        xamlCode &= "<Rectangle  xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" x:Name=""" & xName & """ Width=""" & width & """ Height=""" & height & """  Opacity=""" & opacity & """ "
        xamlCode &= " Fill=""" & FillColor & """ Stroke=""" & BorderColor & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(xamlCode, CanvasName)
    End Sub
    ''' <summary>
    ''' Fills the rectangle with an ImageBrush stretched to its size; the URL is XML-escaped so
    ''' quotes or ampersands cannot break the attribute.
    ''' </summary>
    Public Sub Picture(CanvasName As String, xName As String, pictureURL As String, x As Integer, y As Integer, width As Integer, height As Integer, FillColor As String, BorderColor As String, Optional opacity As Double = 1)

        Dim xamlCode As String = ""
        xamlCode &= "<Rectangle  xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" x:Name=""" & xName & """ Width=""" & width & """ Height=""" & height & """  Opacity=""" & opacity & """ "
        xamlCode &= "  Stroke=""" & BorderColor & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ >"
        xamlCode &= "<Rectangle.Fill><ImageBrush ImageSource=""" & System.Security.SecurityElement.Escape(pictureURL) & """ Stretch=""Fill"" /></Rectangle.Fill>"
        xamlCode &= "</Rectangle>"
        CreateXamlElement(xamlCode, CanvasName)
    End Sub
    ''' <summary>
    ''' No x:Name is written, so the ellipse cannot later be targeted by name through SetProperty or
    ''' the handler helpers.
    ''' </summary>
    Public Sub Ellipse(x As Integer, y As Integer, width As Integer, height As Integer, FillColor As String, BorderColor As String)
        Dim xamlCode As String = ""
        xamlCode &= "<Ellipse Width=""" & width & """ Height=""" & height & """ "
        xamlCode &= " Fill=""" & FillColor & """ Stroke=""" & BorderColor & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(xamlCode)
    End Sub
    Public Sub Ellipse(xName As String, x As Integer, y As Integer, width As Integer, height As Integer, FillColor As String, BorderColor As String)
        Dim xamlCode As String = ""
        xamlCode &= "<Ellipse xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" x:Name=""" & xName & """ Width=""" & width & """ Height=""" & height & """ "
        xamlCode &= " Fill=""" & FillColor & """ Stroke=""" & BorderColor & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(xamlCode)
    End Sub
    ''' <summary>
    ''' The text is XML-escaped before going into the Text attribute, e.g. "A&amp;B" becomes
    ''' "A&amp;amp;B".
    ''' </summary>
    Public Sub DrawString(x As Integer, y As Integer, width As Integer, height As Integer, FontSize As Integer, FillColor As String, words As String)

        Dim tmpxaml As String = ""
        tmpxaml &= "<TextBlock Text=""" & System.Security.SecurityElement.Escape(words) & """ Width=""" & width & """ Height=""" & height & """ FontSize=""" & FontSize & """ "
        tmpxaml &= " Foreground=""" & FillColor & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(tmpxaml)

    End Sub
    Public Sub DrawString(xName As String, x As Integer, y As Integer, width As Integer, height As Integer, FontSize As Integer, FillColor As String, words As String)

        Dim tmpxaml As String = ""
        tmpxaml &= "<TextBlock xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" x:Name=""" & xName & """ Text=""" & System.Security.SecurityElement.Escape(words) & """ Width=""" & width & """ Height=""" & height & """ FontSize=""" & FontSize & """ "
        tmpxaml &= " Foreground=""" & FillColor & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ />"
        CreateXamlElement(tmpxaml)

    End Sub
    ''' <summary>
    ''' Draws the text as vector outlines from GetTextPathData; with fill True the geometry is
    ''' stretched to width and height, with False it keeps its own size.
    ''' </summary>
    Public Sub DrawPathString(Name As String, x As Integer, y As Integer, width As Integer, height As Integer, FontSize As Integer, FillColor As String, BorderColor As String, words As String, FontFamily As String, Optional fill As Boolean = True)

        Dim tmpxaml As String = ""
        tmpxaml &= "<Path xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" Name=""" & Name & """ Width=""" & width & """ Height=""" & height & """  "
        tmpxaml += "  Fill=""" & FillColor & """ Stroke=""" & BorderColor & """ Stretch=""" & IIf(fill, "Fill", "None") & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ Data=""" & GetTextPathData(words, FontFamily, FontSize) & """ />"
        CreateXamlElement(tmpxaml)
    End Sub
    ''' <summary>
    ''' Same as the overload above, but the path is created inside the canvas named by CanvasName.
    ''' </summary>
    Public Sub DrawPathString(CanvasName As String, Name As String, x As Integer, y As Integer, width As Integer, height As Integer, FontSize As Integer, FillColor As String, BorderColor As String, words As String, FontFamily As String, Optional fill As Boolean = True)

        Dim tmpxaml As String = ""
        tmpxaml &= "<Path xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" Name=""" & Name & """ Width=""" & width & """ Height=""" & height & """  "
        tmpxaml += "  Fill=""" & FillColor & """ Stroke=""" & BorderColor & """ Stretch=""" & IIf(fill, "Fill", "None") & """ Canvas.Left=""" & x & """ Canvas.Top=""" & y & """ Data=""" & GetTextPathData(words, FontFamily, FontSize) & """ />"
        CreateXamlElement(tmpxaml, CanvasName)
    End Sub

End Class
