Imports System.Web
Imports FenteRio.FenteRio

''' <summary>
''' The form-manager page (setting formmanager): GET shows the form of ?webformid= (an id, a code or a
''' title) filled with its record or its initial values; POST runs the form's insert command with the
''' posted values, then its e-mail, and shows what they returned.
''' </summary>
Public Class FormManager
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim objForm As New FormFactory2018
        Dim strError As String = objForm.MakeForm(context.Request.QueryString("webformid"))
        context.Response.ContentType = "text/html"
        context.Response.Write("<!DOCTYPE html><html><body>" & vbCrLf)
        If strError.Length > 0 Then
            context.Response.Write(HttpUtility.HtmlEncode(strError))
        ElseIf context.Request.HttpMethod = "POST" Then
            Dim colValues As SolverelParameterContainer = objForm.ProcessCollections()
            context.Response.Write("<p>ProcessSourceCode: " & objForm.ProcessSourceCode(objForm.InsertCommand, colValues) & "</p>")
            context.Response.Write("<p>ProcessEmail: " & objForm.ProcessEmail(colValues) & "</p>")
        Else
            If objForm.SelectCommand.Length > 0 Then
                objForm.LoadSelectData2Control()
            Else
                objForm.SetInitialValues()
            End If
            context.Response.Write("<form method=""post"">" & objForm.Controls2HTML() & "</form>")
        End If
        context.Response.Write(vbCrLf & "</body></html>")
    End Sub
End Class
