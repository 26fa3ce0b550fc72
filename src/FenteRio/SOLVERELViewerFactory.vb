Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Text

Namespace FenteRio
Public Class SOLVERELViewerFactory
    Inherits FormFactory2018
    Protected objSB As New StringBuilder
    Sub New()

    End Sub
    ''' <summary>
    ''' Appends the given HTML unchanged to objSB, in call order.
    ''' </summary>
    Public Sub ViewerHtml(strHTML As String)
        objSB.Append(strHTML)

    End Sub
End Class
End Namespace
