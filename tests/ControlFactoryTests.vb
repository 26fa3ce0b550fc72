Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Xunit

Namespace FenteRio
''' <summary>
''' ASPControlFactory: Web Forms controls and values, list controls, look-ups, the modify service,
''' encryption and mail.
''' </summary>
Public Class ControlFactoryTests
    ''' <summary>
    ''' Flattens a list to "value:text" pairs joined by "|", so a whole list is compared in one
    ''' Assert.Equal. For example, items NL and BE added as plain strings give "NL:NL|BE:BE".
    ''' </summary>
    Private Shared Function Items(colItems As ListItemCollection) As String
        Return String.Join("|", colItems.Cast(Of ListItem).Select(Function(objItem) objItem.Value & ":" & objItem.Text))
    End Function

    ''' <summary>
    ''' Creates any ListControl through its parameterless constructor and sets its ID. Each string
    ''' is added as an item whose value and text are both that string.
    ''' </summary>
    Private Shared Function ListOf(Of T As ListControl)(strId As String, ParamArray arrValues As String()) As T
        Dim objList As T = Activator.CreateInstance(Of T)()
        objList.ID = strId
        For Each strValue As String In arrValues
            objList.Items.Add(strValue)
        Next
        Return objList
    End Function

    <Fact> Public Sub WebFormsControlsGiveTheirValuesAndTakeThemBack()
        TestSite.Request()
        Dim objPage As New Panel
        Dim objInner As New Panel
        Dim objLand As DropDownList = ListOf(Of DropDownList)("Land", "NL", "BE")
        Dim objTalen As CheckBoxList = ListOf(Of CheckBoxList)("Talen", "a", "b", "c")
        Dim objKeuze As RadioButtonList = ListOf(Of RadioButtonList)("Keuze", "x", "y")
        Dim objLijst As ListBox = ListOf(Of ListBox)("Lijst", "p", "q")
        Dim objAkkoord As New CheckBox With {.ID = "Akkoord", .Checked = True}
        Dim objNaam As New TextBox With {.ID = "Naam", .Text = "Piet"}
        Dim objDatum As New TextBox With {.ID = "Datum", .Text = "2017-12-31"}
        Dim objVerborgen As New HiddenField With {.ID = "Verborgen", .Value = "h"}
        Dim objDag As New Calendar With {.ID = "Dag", .SelectedDate = New Date(2017, 12, 31)}
        Dim objTekst As New Label With {.ID = "Tekst"}
        ' objDatum is added to the nested panel objInner. The expected "datum=..." shows that
        ' Controls2ParameterContainer also reaches child controls, and that it lists them after
        ' all direct children.
        For Each objControl As System.Web.UI.Control In {objLand, objTalen, objKeuze, objLijst, objAkkoord, objNaam, objVerborgen, objDag, objTekst}
            objPage.Controls.Add(objControl)
        Next
        objPage.Controls.Add(objInner)
        objInner.Controls.Add(objDatum)
        objLand.SelectedValue = "BE"
        objTalen.Items(0).Selected = True
        objTalen.Items(2).Selected = True
        objKeuze.SelectedValue = "y"
        objLijst.SelectedValue = "q"
        Dim colValues As SolverelParameterContainer = ASPControlFactory.Controls2ParameterContainer(objPage.Controls)
        ' Names are the control IDs in lower case. Checked items of a CheckBoxList join as "a,c",
        ' a checked CheckBox gives 1, and a Calendar gives its date as yyyy-MM-dd.
        Assert.Equal("land=BE talen=a,c keuze=y lijst=q akkoord=1 naam=Piet verborgen=h dag=2017-12-31 datum=2017-12-31",
            String.Join(" ", colValues.PCCollection.Select(Function(objP) objP.GetName & "=" & objP.GetValue)))
        objTalen.Items(0).Selected = False
        objTalen.Items(2).Selected = False
        objAkkoord.Checked = False
        colValues = ASPControlFactory.Controls2ParameterContainer(objPage.Controls)
        ' With no item selected, the check box list yields -999, and the unchecked CheckBox yields
        ' 0.
        Assert.Equal("-999", colValues.GetItemValue("talen"))
        Assert.Equal("0", colValues.GetItemValue("akkoord"))
        ' Pushes values back into the same controls. The value "NULL" clears the TextBox's text,
        ' and "b,c" selects the second and third items while clearing the first.
        ASPControlFactory.ParameterContainer2Controls(objPage.Controls, FormTests.Values("land", "NL", "talen", "b,c", "keuze", "x", "lijst", "p",
            "naam", "NULL", "akkoord", "1", "datum", "2018-01-02", "verborgen", "v", "dag", "2018-01-02", "tekst", "Hallo"))
        ' The double space between p and v is objNaam.Text, which is empty because of the "NULL"
        ' value.
        Assert.Equal("NL x p  v Hallo 2018-01-02", String.Join(" ", objLand.SelectedValue, objKeuze.SelectedValue, objLijst.SelectedValue, objNaam.Text,
            objVerborgen.Value, objTekst.Text, objDag.SelectedDate.ToString("yyyy-MM-dd")))
        ' The TextBox inside the nested panel is filled as well.
        Assert.Equal("2018-01-02", objDatum.Text)
        Assert.True(objAkkoord.Checked)
        Assert.Equal("False True True", String.Join(" ", objTalen.Items.Cast(Of ListItem).Select(Function(objItem) objItem.Selected)))
    End Sub

    <Fact> Public Sub ListControlsAreFilledFromSqlCodeListsAndLevels()
        TestSite.Request()
        Const LandSql As String = "SELECT searchcode, description, section FROM WEBCODELIST WHERE section = 'land' ORDER BY 2"
        Dim objList As New DropDownList
        ' Given column names, values and texts come from those columns. Rows arrive sorted by
        ' description because of ORDER BY 2.
        ASPControlFactory.Sql2ListControl(LandSql, objList, "searchcode", "description")
        Assert.Equal("BE:Belgie|NL:Nederland", Items(objList.Items))
        Dim objJoined As New ListBox
        ' Without column names, the first column becomes the value and the remaining columns are
        ' joined by ", " as the text, e.g. "Belgie, land".
        ASPControlFactory.Sql2ListControl(LandSql, objJoined)
        Assert.Equal("BE:Belgie, land|NL:Nederland, land", Items(objJoined.Items))
        Dim objCodes As New DropDownList
        ASPControlFactory.CodeList2Control("section", "'land'", objCodes)
        ' CodeList2Control puts an empty-valued choose item first, ahead of the codes.
        Assert.Equal(": -- Maak je keuze-- |BE:Belgie|NL:Nederland", Items(objCodes.Items))
        Dim objLevels As New DropDownList
        ASPControlFactory.WebLevel2Control(objLevels)
        ' WebLevel2Control puts its choose item last, with value 0.
        Assert.Equal("1:Bezoeker|3:Redacteur|0: -- Maak je keuze-- ", Items(objLevels.Items))
        Dim objSelect As New HtmlSelect
        ' FillOptionList on an HtmlSelect appends its choose item last, with value -1.
        Call New ASPControlFactory().FillOptionList(objSelect, LandSql)
        Assert.Equal("BE:Belgie|NL:Nederland|-1:-- Maak je keuze --", Items(objSelect.Items))
    End Sub

    <Fact> Public Sub LookUpsGiveRowsTextsSourceCodeControlsAndLinks()
        TestSite.Request()
        Assert.Equal(2, ASPControlFactory.Statement2DataSet("SELECT * FROM WEBCODELIST WHERE section = 'land'").Tables(0).Rows.Count)
        Assert.Equal("Jan", ASPControlFactory.Statement2SingleRow("SELECT naam FROM AANMELDING WHERE aanmeldingid = 1").GetItemValue("naam"))
        ' The optional second argument is the name of the app setting that holds another
        ' connection string.
        Assert.Equal("Model", ASPControlFactory.Statement2SingleRow("SELECT name FROM t_package WHERE package_id = 1",
            Configuration.ConfigurationManager.AppSettings("eap_connection")).GetItemValue("name"))
        Assert.Equal("UPDATE AANMELDING SET land = 'BE'", ASPControlFactory.GetFormSqlStatement("Bereken"))
        Dim objControl As SOLVERELControl = ASPControlFactory.CreateSingleControl("geboren")
        ' CreateSingleControl builds a control from its name alone; here it gets the type
        ' CALENDARSLE and the text Geboren.
        Assert.Equal("CALENDARSLE Geboren", objControl.ControlType & " " & objControl.ControlText)
        Assert.Equal("Welkom", ASPControlFactory.GetWebTekst("welkom"))
        ' The same key gives a different text from GetWebTekstMemo than from GetWebTekst.
        Assert.Equal("Lange tekst", ASPControlFactory.GetWebTekstMemo("welkom"))
        Const ContentSql As String = "SELECT webpage, pagetitle FROM WEBCONTENT ORDER BY pagetitle"
        ' The count limits the number of items. Each item is an li holding a link made of the
        ' prefix plus the webpage column, with pagetitle as the link text.
        Assert.Equal("<li><a href='p.aspx?p=dijk' >Dijken</a></li><li><a href='p.aspx?p=fiets' >Fietsen</a></li>",
            ASPControlFactory.TopLinks2Li("p.aspx?p=", ContentSql, 2, "webpage", "pagetitle"))
        ' With count 1 only the first row by page title is listed.
        Assert.Equal("<li><a href='p.aspx?p=dijk' >Dijken</a></li>", ASPControlFactory.TopContent2Li("p.aspx?p=", ContentSql, 1))
    End Sub

    ''' <summary>
    ''' ExecuteModifyService returns "" on success and the error text on failure, so callers test
    ''' for an empty string.
    ''' </summary>
    <Fact> Public Sub ModifyServiceRunsAStatementOnTheDefaultOrANamedConnection()
        TestSite.Request()
        Assert.Equal("", ASPControlFactory.ExecuteModifyService("INSERT INTO WEBTEKST (naam, waarde_tekst) VALUES ('dienst', 'ja')"))
        Assert.Equal("ja", ASPControlFactory.GetWebTekst("dienst"))
        ' The test expects an update through the eap_connection setting to be visible to
        ' GetWebTekst. In the test site, both settings therefore reach the same data.
        Assert.Equal("", ASPControlFactory.ExecuteModifyService("UPDATE WEBTEKST SET waarde_tekst = 'nee' WHERE naam = 'dienst'", "eap_connection"))
        Assert.Equal("nee", ASPControlFactory.GetWebTekst("dienst"))
        ' A truncated statement returns SQLite's "incomplete input" message instead of throwing.
        Assert.Contains("incomplete input", ASPControlFactory.ExecuteModifyService("UPDATE WEBTEKST SET", "eap_connection"))
    End Sub

    ''' <summary>
    ''' The input mixes accented letters and a euro sign, so the round trip covers non-ASCII text.
    ''' </summary>
    <Fact> Public Sub EncryptedTextDecryptsToItself()
        Dim strSecret As String = ASPControlFactory.Encrypt("Geheim: één €")
        Assert.NotEqual("Geheim: één €", strSecret)
        Assert.Equal("Geheim: één €", ASPControlFactory.Decrypt(strSecret))
    End Sub

    <Fact> Public Sub VerstuurMailSendsAnHtmlMailOrSaysWhyNot()
        ' The listener starts before the request, so it captures the SMTP session that
        ' VerstuurMail opens.
        MailListener.Start()
        TestSite.Request()
        Dim strMelding As String = ""
        ' strMelding is passed as the last argument and afterwards holds the outcome text.
        Assert.True(ASPControlFactory.VerstuurMail("Onderwerp", "<p>Hallo</p>", "", "piet@localhost", strMelding))
        Assert.Equal("Mail verstuurd", strMelding)
        ' Checks the raw SMTP transcript: the recipient command, the subject header, the HTML
        ' content type and the body.
        Assert.Contains("RCPT TO:<piet@localhost>", MailListener.Mails(0))
        Assert.Contains("Subject: Onderwerp", MailListener.Mails(0))
        Assert.Contains("text/html", MailListener.Mails(0))
        Assert.Contains("<p>Hallo</p>", MailListener.Mails(0))
        ' An unparsable address makes VerstuurMail return False, and its message names
        ' FormatException.
        Assert.False(ASPControlFactory.VerstuurMail("Onderwerp", "x", "", "geen adres", strMelding))
        Assert.Contains("FormatException", strMelding)
    End Sub
End Class
End Namespace
