' The example page: draws a few shapes on a blank canvas, makes one draggable, and shows what
' the canvas's server events receive.
Public Class DefaultPage
    Inherits System.Web.UI.Page

    Protected WithEvents Canvas1 As EvleNex.DynamicXaml
    Protected Label1 As System.Web.UI.WebControls.Label

    Private Sub DefaultPage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Draws only on the first request, not again on the postbacks that a click or a drop
        ' raises.
        If Not IsPostBack Then
            Canvas1.Line(10, 250, 390, 250, "Gray")
            Canvas1.DrawString(10, 260, 380, 30, 16, "Black", "Drag the blue box; click the circle.")
            Canvas1.Ellipse("circle", 250, 60, 80, 80, "Orange", "Black")
            ' Clicking the circle posts back and raises OnMouseLeftButtonDown below.
            Canvas1.AddOnMouseLeftButtonDownEventHandler("circle")
            ' #FF3399FF is opaque ARGB with red 0x33, green 0x99 and blue 0xFF.
            Canvas1.Rectangle("box", 40, 60, 100, 70, "#FF3399FF", "Black")
            ' Dropping the box posts back and raises OnDragDrop with the box's name and position.
            Canvas1.SupportDragDrop("box")
        End If
    End Sub

    Private Sub Canvas1_OnDragDrop(ByVal ElementName As String, ByVal x As Integer, ByVal y As Integer) Handles Canvas1.OnDragDrop
        Label1.Text = "OnDragDrop: " & ElementName & " dropped at " & x & "," & y
    End Sub

    Private Sub Canvas1_OnMouseLeftButtonDown(ByVal ElementName As String, ByVal x As Integer, ByVal y As Integer, ByVal absX As Integer, ByVal absY As Integer) Handles Canvas1.OnMouseLeftButtonDown
        ' The label reports x,y as the click position and absX,absY as the page position.
        Label1.Text = "OnMouseLeftButtonDown: " & ElementName & " at " & x & "," & y & " (page " & absX & "," & absY & ")"
    End Sub

End Class
