' Declares a chart web control that adds nothing of its own to DynamicXaml.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports Microsoft.Web.Preview.UI.Controls


<DefaultProperty("DataSource"), ToolboxData("<{0}:WebChart runat=server></{0}:WebChart>")> _
Public Class WebChart
    Inherits DynamicXaml

End Class
