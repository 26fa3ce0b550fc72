Imports Xunit

Namespace FenteRio
''' <summary>
''' The older form builder, HTMLControlBuilder.
''' </summary>
Public Class BuilderTests
    <Fact> Public Sub MakeControlsShowsTheHtmlReportsOfTheirControlSQL()
        TestSite.Request()
        Dim strHtml As String = New HTMLControlBuilder("2", "Entry form").MakeControls()
        Assert.Contains("<TABLE>" & vbCrLf & "<TR><TD>Jan</TD><TD>NL</TD></TR></TABLE>", strHtml)
        Assert.Contains("<TABLE><TR><TD> naam</TD><TD>Jan</TD></TR>" & vbCrLf & "<TR><TD> land</TD><TD>NL</TD></TR>", strHtml)
        Assert.Contains("<P>Jan<BR>NL<BR></P>", strHtml)
    End Sub
End Class
End Namespace
