Imports System.IO
Imports System.Net.Mail
Imports System.Web
Imports Xunit

Namespace FenteRio
''' <summary>
''' The form jobs of FormFactory2018: a form from the database, as HTML, filled, saved and mailed.
''' </summary>
Public Class FormTests
    ''' <summary>
    ''' Reads the array two at a time, name then value. A repeated name keeps a single entry holding
    ''' the later value, because AddParameter overwrites it.
    ''' </summary>
    Public Shared Function Values(ParamArray arrPairs As String()) As SolverelParameterContainer
        Dim colPara As New SolverelParameterContainer
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            colPara.AddParameter(arrPairs(i), arrPairs(i + 1), "String")
        Next
        Return colPara
    End Function

    ''' <summary>
    ''' Fails the test unless MakeForm returns "", the same empty error string that FormManager's
    ''' ProcessRequest treats as success.
    ''' </summary>
    Private Shared Function Form(strForm As String, ParamArray arrPairs As String()) As FormFactory2018
        Dim objForm As New FormFactory2018
        Assert.Equal("", objForm.MakeForm(strForm, Values(arrPairs)))
        Return objForm
    End Function

    <Fact> Public Sub MakeFormReadsTheFormAndItsControlsUpToTheLoginLevel()
        TestSite.Request()
        Dim objForm As FormFactory2018 = Form("AANM", "sectie", "land")
        Assert.Equal(3, objForm.colControl.CollectionLength)
        Assert.Equal("INSERT INTO AANMELDING (naam, land) VALUES (#naam#, #land#)", objForm.InsertCommand)
        Assert.StartsWith("SELECT naam, land", objForm.SelectCommand)
        Assert.StartsWith("SELECT naam || '@localhost'", objForm.EmailCommand)
        Assert.Equal("Beste @@naam@@, welkom.", objForm.EmailTemplate)
        Assert.Contains("section = 'land'", objForm.colControl.GetControl("land").GetControlSQL())
        Dim objLinks As FormFactory2018 = Form("OVER", "naam", "Piet")
        ' Placeholders in a control's text and hyperlink are filled from the given values, e.g.
        ' "Web " followed by the naam value.
        Assert.Equal("Web Piet", objLinks.colControl.GetControl("web").ControlText)
        Assert.Equal("http://localhost/Piet", objLinks.colControl.GetControl("web").ControlHyperlink)
        ' A form that cannot be found returns the message "Form data not found" instead of "".
        Assert.Equal("Form data not found", New FormFactory2018().MakeForm("Onbekend", Values()))
        ' A request carrying a level cookie of 5 makes form 1 come back with four controls.
        TestSite.Request("", Nothing, {TestSite.LevelCookie("5")})
        Assert.Equal(4, Form("1").colControl.CollectionLength)
    End Sub

    <Fact> Public Sub MakeContentAddsTheContentToTheRequestValues()
        TestSite.Request("naam=Piet")
        Dim objForm As New FormFactory2018
        ' MakeContent stores the content under the name webpage. The naam value from the query
        ' string still fills the link text, so request values are kept alongside the content.
        Assert.Equal("", objForm.MakeContent("OVER", "<p>inhoud</p>"))
        Assert.Equal("<p>inhoud</p>", objForm.colPara.GetItemValue("webpage"))
        Assert.Equal("Web Piet", objForm.colControl.GetControl("web").ControlText)
    End Sub

    <Fact> Public Sub Controls2HTMLShowsEachControlThroughItsTemplate()
        TestSite.Request()
        Dim objForm As FormFactory2018 = Form("1", "sectie", "land")
        ' Values set after MakeForm are the ones Controls2HTML renders.
        objForm.colControl.SetControlValue("land", "BE")
        objForm.colControl.SetControlValue("naam", "Tom & ""Jerry""")
        Dim strHtml As String = objForm.Controls2HTML()
        ' Values are HTML-encoded inside the value attribute: & becomes &amp; and a double quote
        ' becomes &quot;.
        Assert.Contains("name=""naam"" id=""naam"" value=""Tom &amp; &quot;Jerry&quot;""", strHtml)
        ' The default layout is a striped table with one row per control: label cell, then control
        ' cell. The label of a required control ends in *.
        Assert.StartsWith("<table class='table table-striped' ><tr><td>Naam*</td><td><input type=""text"" required name=""naam""", strHtml)
        Assert.Contains("<option selected value=""BE"" >Belgie</option>", strHtml)
        Assert.Contains("<option value=""NL"" >Nederland</option>", strHtml)
        Assert.Contains("<tr><td>Geboren </td><td><input type=""date"" name=""geboren""", strHtml)
        Assert.EndsWith("</table>", strHtml)
    End Sub

    <Fact> Public Sub Controls2HTMLTakesBootstrapOrAnOwnTemplate()
        TestSite.Request()
        Dim objForm As FormFactory2018 = Form("1", "sectie", "land")
        ' Passing True drops the table, so the output starts with the first input itself.
        Assert.StartsWith("<input type=""text"" required name=""naam""", objForm.Controls2HTML(True))
        ' The template is applied per control, with #controllabel# and #control# filled in. The
        ' two other strings wrap the whole output.
        Dim strHtml As String = objForm.Controls2HTML("<p>#controllabel#: #control#</p>", "<div>", "</div>")
        Assert.StartsWith("<div><p>Naam*: <input type=""text"" required name=""naam""", strHtml)
        Assert.Contains("<p>Land : <select name=""land""", strHtml)
    End Sub

    <Fact> Public Sub Controls2HTMLShowsChoicesLinksViewersAndReports()
        TestSite.Request()
        Dim objForm As FormFactory2018 = Form("OVER", "naam", "Piet")
        ' A checkbox with value "1" renders as checked. In a checkbox list, only the item whose
        ' value matches is checked.
        objForm.colControl.SetControlValue("akkoord", "1")
        objForm.colControl.SetControlValue("talen", "BE")
        objForm.colControl.SetControlValue("keuze", "NL")
        Dim strHtml As String = objForm.Controls2HTML()
        Assert.Contains("name=""akkoord"" id=""akkoord"" value=""1"" checked", strHtml)
        Assert.Contains("<input type=""CHECKBOX"" checked name=""talen"" id=""talen"" value=""BE"" >Belgie<br />", strHtml)
        Assert.Contains("<input type=""CHECKBOX"" name=""talen"" id=""talen"" value=""NL"" >Nederland<br />", strHtml)
        ' The keuze radios sit side by side with no <br />, while the staand radios each end in
        ' <br />.
        Assert.Contains("<input type=""radio"" name=""keuze""  value=""NL"" checked  >Nederland<input type=""radio"" name=""keuze""  value=""BE"" >Belgie</div>", strHtml)
        Assert.Contains("<input type=""radio"" name=""staand""  value=""BE"" >Belgie<br />", strHtml)
        Assert.Contains("<a href=""FormManager.aspx?webformid=1"" title="""">Aanmelden</a>", strHtml)
        Assert.Contains("<a href=""http://localhost/Piet"" target=""_blank""", strHtml)
        ' Table, grouped, detail and list controls render the rows of their own queries.
        Assert.Contains("<tr><td>Tabel</td><td><table><tr><th>Naam</th><th>Land</th></tr><tr><td>Jan</td><td>NL</td></tr></table>", strHtml)
        Assert.Contains("<div class=""row"" ><h4>NL</h4><ul><li>Jan</li></ul></div>", strHtml)
        Assert.Contains("<table class='table table-hover'><tbody><tr><td>Naam</td><td>Jan</td></tr><tr><td>Land</td><td>NL</td></tr></tbody></table>", strHtml)
        Assert.Contains("<tr><td>Lijst</td><td><TABLE>" & vbCrLf & "<TR><TH>naam</TH><TH>land</TH></TR><TR><TD>Jan</TD><TD>NL</TD></TR></TABLE></td></tr>", strHtml)
        Assert.Contains("<tr><td>Detail</td><td><TABLE><TR><TD> naam</TD><TD>Jan</TD></TR>", strHtml)
        Assert.Contains("<P>Jan<BR>NL<BR></P>", strHtml)
    End Sub

    <Fact> Public Sub TheRecordOrTheInitialValuesFillTheControls()
        ' id=1 in the query string picks the record that LoadSelectData2Control loads into the
        ' controls. It returns True when a row is found.
        TestSite.Request("id=1")
        Dim objForm As New FormFactory2018
        Assert.Equal("", objForm.MakeForm("AANM"))
        Assert.True(objForm.LoadSelectData2Control())
        Assert.Equal("Jan", objForm.colControl.GetControl("naam").ControlValue)
        Assert.Equal("NL", objForm.colControl.GetControl("land").ControlValue)
        ' The date comes back as yyyy-MM-dd.
        Assert.Equal("2017-12-31", objForm.colControl.GetControl("geboren").ControlValue)
        Dim objNew As FormFactory2018 = Form("AANM")
        ' SetInitialValues fills only controls that have an initial value (land gets BE) and
        ' leaves naam empty.
        objNew.SetInitialValues()
        Assert.Equal("BE", objNew.colControl.GetControl("land").ControlValue)
        Assert.Equal("", objNew.colControl.GetControl("naam").ControlValue)
        ' SetControlValue finds the name regardless of case, turns "NULL" into "" and returns
        ' False for an unknown name.
        Assert.True(objNew.colControl.SetControlValue("NAAM", "NULL"))
        Assert.Equal("", objNew.colControl.GetControl("naam").ControlValue)
        Assert.False(objNew.colControl.SetControlValue("onbekend", "x"))
        ' A missing value empties the control, a date among them.
        Assert.True(objNew.colControl.SetControlValue("geboren", Nothing) And objNew.colControl.SetControlValue("naam", Nothing))
        Assert.Equal("", objNew.colControl.GetControl("geboren").ControlValue & objNew.colControl.GetControl("naam").ControlValue)
        ' The same form object, under a new request with id=999, finds no row. The test expects
        ' the id to be read when LoadSelectData2Control runs.
        TestSite.Request("id=999")
        Assert.False(objNew.LoadSelectData2Control())
    End Sub

    <Fact> Public Sub ProcessSourceCodeRunsEachKeptSubcommandWithTheFormValues()
        TestSite.Request()
        Dim objForm As New FormFactory2018
        ' Each <subcommand> runs separately, and one whose <condition> is false, such as a == b,
        ' is skipped. The apostrophe in O'Brien is harmless because ExecuteModify binds #naam# as
        ' the parameter @p1 instead of pasting the text in.
        Assert.True(objForm.ProcessSourceCode("<subcommand>INSERT INTO AANMELDING (naam, land) VALUES (#naam#, #land#)</subcommand>" &
            "<subcommand><condition>a == b</condition>DELETE FROM AANMELDING</subcommand>", Values("naam", "O'Brien", "land", "BE")))
        Assert.Equal("BE", ASPControlFactory.Statement2SingleRow("SELECT land FROM AANMELDING WHERE naam = 'O''Brien'", "").GetItemValue("land"))
        ' The conditions see the form's values; a quoted placeholder is bound too, and the no-choice value as NULL.
        Assert.True(objForm.ProcessSourceCode("<subcommand><condition>#soort# == lid</condition>INSERT INTO AANMELDING (naam, land) VALUES ('#naam#', #land#)</subcommand>" &
            "<subcommand><condition>#soort# == gast</condition>DELETE FROM AANMELDING WHERE naam = 'Lid'</subcommand>", Values("soort", "lid", "naam", "Lid", "land", "-9999")))
        ' Reads back the text "NULL" because SOLVERELSupplier.Field2Text turns a database NULL
        ' into that string.
        Assert.Equal("NULL", ASPControlFactory.Statement2SingleRow("SELECT land FROM AANMELDING WHERE naam = 'Lid'", "").GetItemValue("land"))
        ' A statement against a missing table makes ProcessSourceCode return False. The next line
        ' shows the SQLite message.
        Assert.False(objForm.ProcessSourceCode("INSERT INTO ONBEKEND (naam) VALUES (#naam#)", Values("naam", "x")))
        Assert.Contains("no such table: ONBEKEND", ASPControlFactory.ExecuteModifyService("INSERT INTO ONBEKEND (naam) VALUES (1)"))
    End Sub

    <Fact> Public Sub ProcessEmailMailsEachRowOfTheListOrTheFormTemplate()
        MailListener.Start()
        TestSite.Request()
        Dim objForm As FormFactory2018 = Form("AANM")
        ' Each successful mail is reported as one line ending in <BR>. No row for the id gives the
        ' not-found message instead.
        Assert.Equal("Versturen email naar Jan@localhost is gelukt<BR>", objForm.ProcessEmail(Values("id", "1")))
        Assert.Equal("Geen gegevens gevonden voor e-mailing<br>", objForm.ProcessEmail(Values("id", "999")))
        ' This form returns "" yet still sends a mail, the second one checked below, built from
        ' its template and the given values.
        Assert.Equal("", Form("CONT").ProcessEmail(Values("naam", "Piet", "land", "BE")))
        Assert.Equal(2, MailListener.Mails.Count)
        Assert.Contains("RCPT TO:<Jan@localhost>", MailListener.Mails(0))
        Assert.Contains("Beste Jan, welkom.", MailListener.Mails(0))
        Assert.Contains("RCPT TO:<ontvanger@localhost>", MailListener.Mails(1))
        Assert.Contains("Naam: Pietuit Belgie", MailListener.Mails(1))
        ' A form that was never made returns "".
        Assert.Equal("", New FormFactory2018().ProcessEmail(Values()))
        ' The site's emailmaster.html wraps the message.
        File.WriteAllText(TestSite.Folder & "emailmaster.html", "<html>#message#</html>")
        Try
            Assert.True(SolverelEmailFactory.AspxEmail.SendMail(New SmtpClient(), New MailMessage, "Titel", "<p>Hallo</p>", "piet@localhost"))
            ' This is the third captured mail, after the two sent by ProcessEmail above.
            Assert.Contains("<html><p>Hallo</p></html>", MailListener.Mails(2))
        Finally
            File.Delete(TestSite.Folder & "emailmaster.html")
        End Try
    End Sub

    <Fact> Public Sub MetaDataComesFromTheTemplateReportRowsAndPageTitle()
        TestSite.Request()
        Dim objForm As FormFactory2018 = Form("3")
        ' Each report row of form 3 becomes an h2 heading, and PaginaTitel equals the first of
        ' them.
        Assert.Contains("<h2>Fietsen</h2><h2>Molens</h2>", objForm.Controls2HTML())
        Assert.Equal("fiets, molen", objForm.Trefwoorden)
        Assert.Equal("Over molens", objForm.Samenvatting)
        Assert.Equal("Fietsen", objForm.PaginaTitel)
    End Sub

    ''' <summary>
    ''' Subclasses the viewer only to read its protected objSB buffer, which ViewerHtml appends to.
    ''' </summary>
    Private Class Viewer
        Inherits SOLVERELViewerFactory
        Public ReadOnly Property Html As String
            Get
                Return objSB.ToString
            End Get
        End Property
    End Class

    <Fact> Public Sub ViewerHtmlCollectsTheHtml()
        Dim objViewer As New Viewer
        objViewer.ViewerHtml("<p>a</p>")
        objViewer.ViewerHtml("<p>b</p>")
        ' Consecutive calls append in order with no separator between them.
        Assert.Equal("<p>a</p><p>b</p>", objViewer.Html)
    End Sub
End Class
End Namespace
