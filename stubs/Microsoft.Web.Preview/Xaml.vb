' Stand-in for the Xaml control of ASP.NET Futures (Microsoft.Web.Preview.dll), which no
' package registry serves. It holds only what DynamicXaml and LeftMenu use: a WebControl that
' renders the Silverlight plug-in's host object and points it at XamlUrl.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UI.Controls

    Public Class Xaml
        Inherits WebControl

        Public Property XamlUrl() As String
            Get
                Return ViewState("XamlUrl")
            End Get
            Set(ByVal value As String)
                ViewState("XamlUrl") = value
            End Set
        End Property

        Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Object
            End Get
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "application/x-silverlight")
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.WriteBeginTag("param")
            writer.WriteAttribute("name", "source")
            writer.WriteAttribute("value", XamlUrl, True)
            writer.Write(HtmlTextWriter.SelfClosingTagEnd)
        End Sub

    End Class

End Namespace
