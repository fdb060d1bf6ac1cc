' Renders a fixed-size menu as XAML that the page serves back to itself. During PreRender, each
' item's text becomes an outline path and is merged into resource templates. The finished XAML is
' stored in session state, and the control's XAML URL points at this same page with a key. A later
' request carrying RenderXaml=True makes the Load handler write that session entry once and end
' the response. RenderSound1 and RenderSound2 requests return embedded sounds the same way, and
' item clicks run script built from each item's Value.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports Microsoft.Web.Preview.UI.Controls


<ToolboxData("<{0}:LeftMenu runat=server></{0}:LeftMenu>")> _
<DefaultProperty("Text")> _
Public Class LeftMenu
    Inherits Microsoft.Web.Preview.UI.Controls.Xaml
    ''' <summary>
    ''' Lives only for the current request and is not kept in view state, so items must be added
    ''' again on every request before PreRender.
    ''' </summary>
    Private _Items As MenuItemCollection
    Public Property MenuBackgroundImageUrl() As String
        Get
            Return ViewState("_MenuBackgroundImageUrl")
        End Get
        Set(value As String)
            ViewState("_MenuBackgroundImageUrl") = value
        End Set
    End Property
    Public ReadOnly Property Items() As MenuItemCollection
        Get
            If _Items Is Nothing Then
                _Items = New MenuItemCollection()
            End If
            Return _Items
        End Get
    End Property
    <DefaultValue(""), _
   Category("Appearance"), _
   Bindable(True), _
    Localizable(True)> _
    Public Property Text() As String
        Get
            Dim s As String = ViewState("Text")
            ' An unset text reads as an empty string rather than Nothing.
            Return If(s Is Nothing, String.Empty, s)
        End Get
        Set(value As String)
            ViewState("Text") = value
        End Set
    End Property

    ''' <summary>
    ''' Any assigned width is discarded, because both getter and setter pin the base width to 175
    ''' pixels.
    ''' </summary>
    Public Overrides Property Width() As Unit
        Get
            MyBase.Width = Unit.Pixel(175)
            Return MyBase.Width
        End Get
        Set
            MyBase.Width = Unit.Pixel(175)
        End Set
    End Property
    ''' <summary>
    ''' Height is fixed the same way at 367 pixels, whatever value is assigned.
    ''' </summary>
    Public Overrides Property Height() As Unit
        Get
            MyBase.Height = Unit.Pixel(367)
            Return MyBase.Height
        End Get
        Set
            MyBase.Height = Unit.Pixel(367)
        End Set
    End Property
    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        MyBase.RenderContents(writer)

    End Sub

    Private Sub LeftMenu_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If Page.Request.QueryString("RenderXaml") = "True" Then
            Page.Response.Clear()
            Page.Response.ContentType = "text/plain"
            Dim key As String = Page.Request("key")
            ' Only keys starting with xaml_ can be read here, matching the key written in
            ' PreRender. The entry is cleared after one read, so repeating the request returns an
            ' empty body.
            If key IsNot Nothing AndAlso key.StartsWith("xaml_", StringComparison.Ordinal) Then
                Page.Response.Write(Page.Session(key))
                Page.Session(key) = Nothing
            End If
            ' Ending the response stops the rest of the page lifecycle, so neither the later
            ' checks nor normal rendering run for this request.
            Page.Response.End()
        End If
        If Page.Request.QueryString("RenderSound1") = "True" Then
            Page.Response.Clear()
            Page.Response.BinaryWrite(My.Resources.dong)
            Page.Response.End()
        End If
        If Page.Request.QueryString("RenderSound2") = "True" Then
            Page.Response.Clear()
            Page.Response.BinaryWrite(My.Resources.Pop_up)
            Page.Response.End()
        End If
    End Sub
    ''' <summary>
    ''' Returns the text's outline as path markup. The glyphs are laid out in the given font and
    ''' size, built into geometry at the origin, flattened to line segments and converted to their
    ''' string form.
    ''' </summary>
    Private Function GetTextPathData(Text As String, FontFamilyName As String, FontSize As Integer) As String
        Dim typeface As New System.Windows.Media.Typeface(New System.Windows.Media.FontFamily(FontFamilyName), System.Windows.FontStyles.Normal, System.Windows.FontWeights.Normal, System.Windows.FontStretches.Normal)
        'Create a formatted string.
        Dim fmttext As New System.Windows.Media.FormattedText(Text, New System.Globalization.CultureInfo("zh-tw"), System.Windows.FlowDirection.LeftToRight, typeface, FontSize, System.Windows.Media.Brushes.Black)

        'Create a path geometry to represent the text outline.
        Dim pathGeom As System.Windows.Media.PathGeometry = fmttext.BuildGeometry(New System.Windows.Point(0, 0)).GetFlattenedPathGeometry()

        'Convert to a string, print it out (debug only), and return it.
        Dim ret As String = pathGeom.ToString()
        Debug.Print(ret)

        Return ret
    End Function
    Private Sub LeftMenu_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim MenuItemStr As String = ""
        Dim MenuClickCode As String = ""
        ' Vertical offset of each item, with items spaced 30 apart, so the first three sit at 6,
        ' 36 and 66.
        Dim Top As Integer = 6

        Dim index As Integer = 0
        For Each Item As MenuItem In Items
            Dim MenuItemStr1 As String = My.Resources.LeftMenu_MenuItem
            MenuItemStr1 = Replace(MenuItemStr1, "$MenuName$", "item" & index)
            ' Text is XML-escaped because it lands inside XAML markup.
            MenuItemStr1 = Replace(MenuItemStr1, "$MenuText$", System.Security.SecurityElement.Escape(Item.Text))
            MenuItemStr1 = Replace(MenuItemStr1, "$Top$", Top)
            MenuItemStr1 = Replace(MenuItemStr1, "$data$", GetTextPathData(Item.Text, "微軟正黑體", 16))

            Top += 30
            MenuItemStr += MenuItemStr1
            ' Adds one script branch per item, matched on the clicked element's name (item0, item1
            ' and so on). Value is inserted as raw script, not escaped.
            MenuClickCode += "if (sender.Name=='item" & index & "') {" & Item.Value & "}" & vbCrLf

            index += 1
        Next

        Dim LeftMenuXaml As String = My.Resources.LeftMenu_XamlCode

        LeftMenuXaml = Replace(LeftMenuXaml, "$MenuItem$", MenuItemStr)
        LeftMenuXaml = Replace(LeftMenuXaml, "$Menu_Background_ImageSource$", System.Security.SecurityElement.Escape(MenuBackgroundImageUrl))
        ' Picks the separator for appended parameters. A URL with no query gets ?, so page.aspx
        ' becomes page.aspx?RenderSound1=True, while page.aspx?a=1 gets &RenderSound1=True.
        Dim PageUrl As String = Page.Request.Url.AbsoluteUri & IIf(Page.Request.Url.Query = "", "?", "&")
        LeftMenuXaml = Replace(LeftMenuXaml, "$sound1$", System.Security.SecurityElement.Escape(PageUrl & "RenderSound1=True"))
        LeftMenuXaml = Replace(LeftMenuXaml, "$sound2$", System.Security.SecurityElement.Escape(PageUrl & "RenderSound2=True"))

        ' The XAML URL and the session key share the name xaml_ plus ClientID, which lets the Load
        ' handler find this markup. Different client IDs keep several menus on one page apart.
        XamlUrl = PageUrl & "RenderXaml=True&key=xaml_" & ClientID
        Page.Session("xaml_" & ClientID) = LeftMenuXaml

        Dim LeftMenuJs As String = My.Resources.LeftMenu_JavaScript
        LeftMenuJs = Replace(LeftMenuJs, "$MenuItemClick$", MenuClickCode)
        ' Keying on UniqueID registers a separate startup script for each menu instance.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), UniqueID, LeftMenuJs, True)
    End Sub

End Class
