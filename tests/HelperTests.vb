Imports Xunit

Namespace FenteRio
''' <summary>
''' The helpers that pages and the other jobs call: scripts, session and cookies, login, request and SQL.
''' </summary>
Public Class HelperTests
    <Fact> Public Sub MakeJavascriptsDefinesValideerAndValidateForm()
        TestSite.Request()
        Dim strScript As String = SOLVERELJavascriptHelper.MakeJavascripts("Aanmelding")
        Assert.StartsWith("<script type='text/javascript' >", strScript)
        Assert.Contains("function valideer()", strScript)
        Assert.Contains("function validateForm()", strScript)
        Assert.Equal(strScript.Split("{"c).Length, strScript.Split("}"c).Length)
    End Sub
End Class
End Namespace
