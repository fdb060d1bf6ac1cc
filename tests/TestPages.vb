' Code of the test site's Canvas.aspx (tests/Site). A test picks what the page does with the
' "job" cookie.
Public Class CanvasPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' This is the control under test; WithEvents lets the handlers below use Handles.
    ''' </summary>
    Protected WithEvents Canvas1 As DynamicXaml
    ''' <summary>
    ''' Shows what the handlers and the NoPanel and Template jobs report.
    ''' </summary>
    Protected Result As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' There is no IsPostBack check, so the job runs on every request, including postbacks,
    ''' callbacks and XAML fetches; this is why the Commands calls also appear in an async postback.
    ''' </summary>
    Private Sub CanvasPage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Request searches the query string, form, cookies and server variables, so the job cookie
        ' that a Browser sets is found here; an unknown or empty job draws nothing.
        Select Case Request("job")
            Case "XamlCode"
                Canvas1.XamlCode = "<Canvas x:Name='fromCode' />"
            Case "Blank"
                Canvas1.BlankCanvas = True
            Case "BlankColored"
                Canvas1.BlankCanvas = True
                ' ARGB 255,16,32,48 is expected back as #FF102030.
                Canvas1.BackColor = System.Drawing.Color.FromArgb(255, 16, 32, 48)
            Case "Drawing"
                Canvas1.Line(1, 2, 11, 22, "Red")
                Canvas1.Rectangle("layer", "rect", 3, 4, 30, 40, "Green", "Black")
                Canvas1.Picture("layer", "pic", "pic.ashx?id=1&w=8", 0, 0, 8, 8, "White", "Black")
                Canvas1.Ellipse("ell", 5, 6, 50, 60, "Yellow", "Black")
                ' The text holds an apostrophe, tag-like text, an ampersand and quotes, to
                ' exercise both the XAML and the JavaScript escaping.
                Canvas1.DrawString(7, 8, 100, 20, 12, "Black", "Tom's <b> & ""x""")
            Case "Commands"
                Canvas1.ClearCanvas("layer")
                Canvas1.SetProperty("rect", "Opacity", "0.5")
                Canvas1.PlayAnimation("spin", "rect")
                ' The overload with a flag and a repeat value emits PlayAnimation2 instead of
                ' PlayAnimation.
                Canvas1.PlayAnimation("spin", "rect", True, "Forever")
                Canvas1.ResetAnimation("spin")
                Canvas1.AddHandler("rect", "MouseEnter", "Entered")
                Canvas1.RemoveHandler("rect", "MouseEnter", "Entered")
            Case "Click"
                Canvas1.AddOnMouseLeftButtonDownEventHandler("rect")
            Case "Drag"
                Canvas1.SupportDragDrop("rect")
                Canvas1.DiscourageDragDrop("old")
            Case "NoPanel"
                ' An empty panel ID makes both registrations throw; separate Try blocks let the
                ' second one run too, and the messages are joined with |.
                Canvas1.UpdatePanelID = ""
                Try
                    Canvas1.AddOnMouseLeftButtonDownEventHandler("rect")
                Catch ex As Exception
                    Result.Text = ex.Message
                End Try
                Try
                    Canvas1.SupportDragDrop("rect")
                Catch ex As Exception
                    Result.Text &= "|" & ex.Message
                End Try
            Case "Session"
                ' This session value was not stored by the control, and it is used to check that
                ' the control's XAML URL does not return it.
                Session("other") = "private"
            Case "Template"
                Result.Text = Canvas1.GetXamlTemplate("Template.xaml")
        End Select
    End Sub

    ''' <summary>
    ''' Writes the event arguments space-separated so the tests can match them in the postback
    ''' answer.
    ''' </summary>
    Private Sub Canvas1_OnMouseLeftButtonDown(ByVal ElementName As String, ByVal x As Integer, ByVal y As Integer, ByVal absX As Integer, ByVal absY As Integer) Handles Canvas1.OnMouseLeftButtonDown
        Result.Text = "OnMouseLeftButtonDown " & ElementName & " " & x & " " & y & " " & absX & " " & absY
    End Sub

    Private Sub Canvas1_OnDragDrop(ByVal ElementName As String, ByVal x As Integer, ByVal y As Integer) Handles Canvas1.OnDragDrop
        Result.Text = "OnDragDrop " & ElementName & " " & x & " " & y
    End Sub

    ''' <summary>
    ''' Whatever this handler sets in JavaScriptToDo becomes the callback's answer; for rect at 5,6
    ''' it is down('rect',5,6).
    ''' </summary>
    Private Sub Canvas1_OnClientMouseDown(ByVal sender As String, ByVal x As Integer, ByVal y As Integer, ByRef JavaScriptToDo As String) Handles Canvas1.OnClientMouseDown
        JavaScriptToDo = "down('" & sender & "'," & x & "," & y & ")"
    End Sub

    Private Sub Canvas1_OnClientMouseMove(ByVal sender As String, ByVal x As Integer, ByVal y As Integer, ByRef JavaScriptToDo As String) Handles Canvas1.OnClientMouseMove
        JavaScriptToDo = "move('" & sender & "'," & x & "," & y & ")"
    End Sub

End Class
