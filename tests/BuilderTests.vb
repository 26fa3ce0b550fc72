Imports Xunit

Namespace FenteRio
''' <summary>
''' The older form builder, HTMLControlBuilder: every control type of CreateSingleControl.
''' </summary>
Public Class BuilderTests
    ''' <summary>
    ''' Each fragment is checked with Assert.Contains, so only its own exact spacing, attribute
    ''' order and casing are fixed, not where it sits in the page. Between fragments the builder may
    ''' add or reorder output without failing the test. The first fragment ties the label cell, the
    ''' required text input and its initial value together.
    ''' </summary>
    <Fact> Public Sub MakeControlsShowsEveryControlTypeWithItsInitialValue()
        ' Called before any builder is made, as in every test here that reads site or database
        ' data.
        TestSite.Request()
        ' The arguments are a form id as text and a form title. The same id with "Dialog form" or
        ' "Free form" gives different output below.
        Dim strHtml As String = New HTMLControlBuilder("2", "Entry form").MakeControls()
        For Each strPart As String In {
            "<td valign=""top"" width=""25%"" >Naam*</td><td colspan=1 ><input type= ""text"" style=""width: 300px;  height: 25px""  id=""naam"" name=""naam"" required  value=""Piet"" >",
            "<input type= ""date""", "<input type= ""number""", "<input type= ""email""", "<input type= ""time""", "<input type= ""password""",
            "<input type=""checkbox"" name=""P_akkoord""  onClick=", "<input type=""CHECKBOX"" name=""talen"" id=""talen"" value=""NL"" >Nederland<br />",
            "<input type= ""hidden"" name=""verborgen"" value="""">", "<textarea  style='width: 300px;  height: 25px'  onchange='controleerControls();'  name=""opmerking"">",
            "class=""htmlarea""", "<option value=""-9999"" >-- Maak je keuze --</option><option value=""NL"">Nederland</option>", "name=""plaatje"">", "<td colspan=1 ><em>Jan</em></td>",
            "<input type=""radio"" name=""p_keuze""  value=""NL"" onclick=", ">Belgie<br />" & vbCrLf & "<input type=""hidden"" name='staand' value="""" >",
            "<tr><th>aanmeldingid</th><th>naam</th></tr><tr><td><input type=""radio"" name='p_tabel' value=""1"" onClick=",
            "<tr><td colspan=1 >Vul alles in", "<a href=""FormManager.aspx?webformid=1""  >Aanmelden</a>", "<a href=""http://localhost/""  target=""_blank""  >Web</a>",
            "<img src=""logo.png"" alt=""Logo"" />", "<button name=""knop""", "<div id='blok' class='blok' >", "</DIV>",
            "<tr><td colspan=1 ><TABLE>" & vbCrLf & "<TR><TD>Jan</TD><TD>NL</TD></TR></TABLE></td></tr>",
            "<TABLE><TR><TD> naam</TD><TD>Jan</TD></TR>" & vbCrLf & "<TR><TD> land</TD><TD>NL</TD></TR>", "<P>Jan<BR>NL<BR></P>",
            "<input type=""button"" id=""Opslaan"" name=""Opslaan"" value=Opslaan onclick=""javascript:validateForm();"">"}
            ' Assert.Contains compares ordinally and is case-sensitive. Fragments such as
            ' "CHECKBOX", "<TABLE>" and "</DIV>" must appear in exactly that casing.
            Assert.Contains(strPart, strHtml)
        Next
        ' The text Toon must not appear anywhere in the entry form's output.
        Assert.DoesNotContain("Toon", strHtml)
        ' The same form under the title "Dialog form" labels its button Kiezen instead of Opslaan,
        ' and it still calls validateForm.
        Assert.Contains("value=Kiezen onClick=""javascript:validateForm();""", New HTMLControlBuilder("2", "Dialog form").MakeControls())
    End Sub

    <Fact> Public Sub MakeControlsShowsTheRowValuesInFreeFormRowsByControlOrder()
        TestSite.Request()
        ' The image control lists "images/a.png" as a selected option, so that file must exist
        ' under the site folder before MakeControls runs.
        IO.File.WriteAllText(TestSite.Folder & "images/a.png", "")
        Dim objBuilder As New HTMLControlBuilder("2", "Free form")
        ' The expected fragments show how the row values are converted. "31-12-2017" becomes
        ' 2017-12-31, "1,5" becomes 1.5, and "NL,BE" checks the BE box. "a<b" is HTML-encoded,
        ' "x,-999,y" lists only x and y, and "<b>vet</b>" is written unencoded.
        objBuilder.SetFormRowParameters(FormTests.Values("plaatje", "images/a.png", "naam", "Klaas", "datum", "31-12-2017", "bedrag", "1,5", "akkoord", "1", "talen", "NL,BE",
            "land", "BE", "keuze", "BE", "tabel", "1", "toon", "a<b", "rij", "x,-999,y", "opmaak", "<b>vet</b>", "bestand", "a.pdf"))
        Dim strHtml As String = objBuilder.MakeControls()
        For Each strPart As String In {
            "<table class=""detailtable"" >" & vbCrLf & "<tr><td valign=""top"" width=""25%"" >Naam*</td>", "value=""Klaas"" ></td><td valign=""top"" width=""25%"" >Datum</td>",
            "value=""2017-12-31""", "<option selected >images/a.png</option>", "value=""1.5""", "name=""P_akkoord""  checked ", "</td></tr><tr><td colspan=1 ><input type=""checkbox"" name=""P_akkoord""",
            "<input type=""CHECKBOX"" checked name=""talen"" id=""talen"" value=""BE"" >", "<option selected value=""BE"">Belgie</option>",
            "value=""BE"" checked  onclick=", "<input type=""hidden"" name='keuze' value=""BE"" >", "value=""1"" checked  onClick=",
            "<td colspan=""1"" >a&lt;b</td>", "<ul><li>x</li><li>y</li></ul>", "<td colspan=""1"" ><b>vet</b></td>", "<a href=""a.pdf""  >Open bestand</a>"}
            Assert.Contains(strPart, strHtml)
        Next
        ' The free form renders without the Opslaan button.
        Assert.DoesNotContain("Opslaan", strHtml)
    End Sub
End Class
End Namespace
