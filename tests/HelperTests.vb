Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports Xunit

Namespace FenteRio
''' <summary>
''' The helpers that pages and the other jobs call: scripts, session and cookies, login, request and SQL.
''' </summary>
Public Class HelperTests
    ''' <summary>
    ''' MakeJavascripts builds the page script for the form named; splitting on "{" and on "}" gives
    ''' equal piece counts only when the script has as many opening as closing braces.
    ''' </summary>
    <Fact> Public Sub MakeJavascriptsDefinesValideerAndValidateForm()
        ' The helpers read request, response and cookies from HttpContext.Current, so each test
        ' first builds a fresh context with TestSite.Request.
        TestSite.Request()
        Dim strScript As String = SOLVERELJavascriptHelper.MakeJavascripts("Aanmelding")
        Assert.StartsWith("<script type='text/javascript' >", strScript)
        Assert.Contains("function valideer()", strScript)
        Assert.Contains("function validateForm()", strScript)
        Assert.Equal(strScript.Split("{"c).Length, strScript.Split("}"c).Length)
    End Sub

    <Fact> Public Sub LoginLanguageAndValuesGoIntoCookiesAndFromThereIntoSql()
        TestSite.Request()
        SOLVERELSessionCookie.SetLoginLevel("3", "piet")
        SOLVERELSessionCookie.SetLanguage("EN")
        ' The weblevelid passed in among the parameters does not replace the login's level, as the
        ' cookie and the SQL below still give level 3.
        SOLVERELSessionCookie.SetParameters(FormTests.Values("stad", "Delft", "weblevelid", "12", "nummers", "1,2"))
        Dim colCookies As HttpCookieCollection = HttpContext.Current.Response.Cookies
        ' The cookie holds the level as a code, not as the plain text "3".
        Assert.Equal("M47", colCookies("Gebruiker").Values("weblevelid"))
        ' A new request sends the two response cookies back as a browser would; stad still reads
        ' back as Delft, so the parameters travel inside one of these two cookies.
        TestSite.Request("", Nothing, {colCookies("Gebruiker"), colCookies("Taal")})
        Assert.Equal("3 piet EN Delft", String.Join(" ", SOLVERELSessionCookie.GetLoginLevel(), SOLVERELSessionCookie.GetLoginName(),
            SOLVERELSessionCookie.GetLanguage(), SOLVERELSessionCookie.GetCookieValue("stad")))
        ' A cookie value goes in as SQL text, whether its placeholder stands between quotes or not; numbers stay numbers.
        Assert.Equal("3|'piet'|'EN'|'Delft'|1,2|'%Delft%'", SOLVERELSessionCookie.ProcessSql("#weblevelid#|'#loginname#'|#language#|#stad#|#nummers#|'%#stad#%'"))
        ' GetCurrentCookiesAsParameters turns the request's cookie values into a parameter
        ' container, the same values that ProcessSql fills into its placeholders.
        Assert.Equal("Delft", SOLVERELSessionCookie.GetCurrentCookiesAsParameters().GetItemValue("stad"))
        ' Logging out: the browser gets its cookies back expired.
        SOLVERELSessionCookie.ClearCookies()
        colCookies = HttpContext.Current.Response.Cookies
        ' Only the two cookie names come back on the response, in this order.
        Assert.Equal({"Gebruiker", "Taal"}, colCookies.AllKeys)
        Assert.True(colCookies("Gebruiker").Expires < DateTime.Now AndAlso colCookies("Taal").Expires < DateTime.Now)
    End Sub

    <Fact> Public Sub TheLoginLevelIsStoredAsItsCode()
        ' LevelCookie logs in at level 12 in a request of its own and copies the raw cookie text,
        ' so the stored code differs from the text "12".
        Dim objCookie As HttpCookie = TestSite.LevelCookie("12")
        Assert.Equal(")GZ", objCookie.Values("weblevelid"))
        TestSite.Request("", Nothing, {objCookie})
        Assert.Equal("12", SOLVERELSessionCookie.GetLoginLevel())
        ' Putting the plain level text in place of its code gives level "1", the level without a
        ' login, at the next request.
        objCookie.Values("weblevelid") = "12"
        objCookie.Values("stad") = "'s-Hertogenbosch"
        TestSite.Request("", Nothing, {objCookie})
        Assert.Equal("1", SOLVERELSessionCookie.GetLoginLevel())
        ' The single quote inside the value is doubled, so '#stad#' becomes one SQL string
        ' literal: '''s-Hertogenbosch'.
        Assert.Equal("'''s-Hertogenbosch'", SOLVERELSessionCookie.ProcessSql("'#stad#'"))
        ' A code or a name that the client puts in the cookie itself gives no login.
        objCookie = TestSite.LevelCookie("3")
        ' The code that a level 12 login gets, placed in the cookie of a level 3 login, still
        ' yields level "1".
        objCookie.Values("weblevelid") = ")GZ"
        TestSite.Request("", Nothing, {objCookie})
        Assert.Equal("1", SOLVERELSessionCookie.GetLoginLevel())
        objCookie = TestSite.LevelCookie("3")
        ' A loginname added to the cookie by hand reads back as "1", not as "piet".
        objCookie.Values("loginname") = "piet"
        TestSite.Request("", Nothing, {objCookie})
        Assert.Equal("1", SOLVERELSessionCookie.GetLoginName())
        TestSite.Request()
        ' With no cookies at all the level is "1" and the language "NL".
        Assert.Equal("1 NL", SOLVERELSessionCookie.GetLoginLevel() & " " & SOLVERELSessionCookie.GetLanguage())
        TestSite.Request("", Nothing, {TestSite.LevelCookie("6")})
        ' For an untouched level 6 cookie, GetLoginLevel and the #weblevelid# placeholder of
        ' ProcessSql agree.
        Assert.Equal("6|6", SOLVERELSessionCookie.GetLoginLevel() & SOLVERELSessionCookie.ProcessSql("|#weblevelid#"))
    End Sub

    <Fact> Public Sub WithUseSessionForWebLevelTheLoginIsKeptInTheSession()
        TestSite.Request()
        ' TestSite.Request gives a context without session state, so an in-process session
        ' container is attached here by hand.
        SessionStateUtility.AddHttpSessionStateToContext(HttpContext.Current, New HttpSessionStateContainer("sessie", New SessionStateItemCollection,
            Nothing, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        ' Settings are shared by the whole app domain, so the Finally block puts the value back
        ' even when an assertion fails.
        TestSite.Setting("UseSessionForWebLevel", "Y")
        Try
            SOLVERELSessionCookie.SetLoginLevel("3", "piet")
            Assert.Equal("3 piet", SOLVERELSessionCookie.GetLoginLevel() & " " & SOLVERELSessionCookie.GetLoginName())
            ' With the setting on, the login leaves no cookie on the response.
            Assert.Equal(0, HttpContext.Current.Response.Cookies.Count)
            ' Logging out forgets the login in the session too.
            SOLVERELSessionCookie.ClearCookies()
            ' After ClearCookies the level falls back to "1" and the name to "".
            Assert.Equal("1 ", SOLVERELSessionCookie.GetLoginLevel() & " " & SOLVERELSessionCookie.GetLoginName())
        Finally
            TestSite.Setting("UseSessionForWebLevel", "N")
        End Try
    End Sub

    <Fact> Public Sub LoginDataIsTheRowOfANameAndItsPassword()
        TestSite.Request()
        ' The test data holds a row for piet with password geheim at weblevelid 3.
        Assert.Equal("3", SOLVERELHelperClass.GetLoginData("piet", "geheim").GetItemValue("weblevelid"))
        ' A wrong password, one with a space or a parenthesis, and one holding a quoted OR clause
        ' each find no row, giving an empty container.
        For Each strPassword As String In {"fout", "geh eim", "geheim(", "x' OR 'a'='a"}
            Assert.Equal(0, SOLVERELHelperClass.GetLoginData("piet", strPassword).GetItemCount())
        Next
    End Sub

    <Fact> Public Sub RequestValuesAreGatheredFormFirstWithSeveralValuesJoined()
        ' The query string has a twice, b and c; the posted form has b and d.
        TestSite.Request("a=1&a=2&b=q&c=z", "b=f&d=5")
        Dim objRequest As HttpRequest = HttpContext.Current.Request
        Dim colValues As SolverelParameterContainer = SOLVERELHelperClass.VerwerkCollections(objRequest.Form, objRequest.QueryString)
        ' Form values come first, then query values whose name is not yet present: the query's b=q
        ' gives way to the form's b=f, and the two values of a are joined as "1,2".
        Assert.Equal("b=f d=5 a=1,2 c=z", String.Join(" ", colValues.PCCollection.Select(Function(objP) objP.GetName & "=" & objP.GetValue)))
        ' With the third argument True the result holds 2 items, as many as the form has.
        Assert.Equal(2, SOLVERELHelperClass.VerwerkCollections(objRequest.Form, objRequest.QueryString, True).GetItemCount())
        ' Element 0 of the query string is a, whose two values come back comma-joined.
        Assert.Equal("1,2", SOLVERELHelperClass.CollectionElement2Value(objRequest.QueryString, 0, "1"))
        ' FormHeeftElement looks in the posted form and ignores case: "D" finds d, while a, sent
        ' only in the query string, is not found.
        Assert.True(SOLVERELHelperClass.FormHeeftElement("D"))
        Assert.False(SOLVERELHelperClass.FormHeeftElement("a"))
    End Sub

    <Fact> Public Sub ProcessSQLFillsTheValuesAndRewritesTheStatement()
        ' The value -9999 is one that ProcessSQL turns into NULL.
        TestSite.Request("naam=Piet&leeg=-9999")
        ' Trace: #naam# takes the request value, dbo_X loses its prefix, is_more, IS_MORE and
        ' ismore become >=, is_less and isless become <=, -9999, 'NULL' and "NULL" become a bare
        ' NULL, '%null%' becomes '%%', @@l@@ becomes #l# without being filled, and #weblevelid#
        ' gives 1 without a login.
        Assert.Equal("SELECT * FROM X WHERE n = 'Piet' AND a >= 1 AND b >= 2 AND c <= 3 AND d <= 4 AND e >= 5 AND f <= 6 AND g = NULL AND h = NULL " &
            "AND i = NULL AND j LIKE '%%' AND k = #l# AND m <= 1", SOLVERELHelperClass.ProcessSQL("SELECT * FROM dbo_X WHERE n = '#naam#' AND a is_more 1 AND " &
            "b IS_MORE 2 AND c is_less 3 AND d IS_LESS 4 AND e ismore 5 AND f isless 6 AND g = #leeg# AND h = 'NULL' AND i = ""NULL"" AND j LIKE '%null%' " &
            "AND k = @@l@@ AND m <= #weblevelid#"))
        Dim colValues As New SolverelParameterContainer
        ' An empty container still gets the request's value and holds 2 items afterwards.
        Assert.Equal("Piet", SOLVERELHelperClass.ProcessSQL("#naam#", colValues))
        Assert.Equal(2, colValues.GetItemCount())
        ' A value in the given container wins over the request's naam=Piet.
        Assert.Equal("x", SOLVERELHelperClass.ProcessSQL("#naam#", FormTests.Values("naam", "x")))
    End Sub

    <Fact> Public Sub ProcessLanguageChoosesTheTextOfTheLanguage()
        TestSite.Request()
        ' Text is split at "!!": the first part serves NL, the default, and the second serves EN;
        ' text without "!!" comes back whole.
        Assert.Equal("Ja", SOLVERELHelperClass.ProcessLanguage("Ja!!Yes"))
        Assert.Equal("Gewoon", SOLVERELHelperClass.ProcessLanguage("Gewoon"))
        Dim objTaal As New HttpCookie("Taal")
        objTaal.Values("language") = "EN"
        TestSite.Request("", Nothing, {objTaal})
        Assert.Equal("Yes", SOLVERELHelperClass.ProcessLanguage("Ja!!Yes"))
    End Sub

    <Fact> Public Sub SmallHelpersForUrlsValuesDatesPathsAndHelp()
        TestSite.Request()
        ' Trace: @ becomes *at, < becomes *lt, > becomes *gt and the CRLF pair becomes *cr, giving
        ' a*atb*ltc*gt*crd.
        Assert.Equal("a*atb*ltc*gt*crd", SOLVERELHelperClass.ProcessUrl("a@b<c>" & vbCrLf & "d"))
        Assert.Equal(" x", SOLVERELHelperClass.NullIsEmpty("null") & " " & SOLVERELHelperClass.NullIsEmpty("x"))
        Assert.True(SOLVERELHelperClass.IsDatum("2017-12-31"))
        Assert.False(SOLVERELHelperClass.IsDatum("morgen"))
        ' False gives the folder name alone; True puts the site's physical folder in front.
        Assert.Equal("images", SOLVERELHelperClass.GetImageMap(False))
        Assert.Equal(TestSite.Folder & "images", SOLVERELHelperClass.GetImageMap(True))
        ' A help text of "NULL" gives no footer; any other text becomes a link passing it to
        ' displayFormHelp.
        Assert.Equal("", SOLVERELHelperClass.MakeHtmlFooter("NULL"))
        Assert.Equal("<a href=""javascript:displayFormHelp('Help', 'Uitleg') "" >Help</a>", SOLVERELHelperClass.MakeHtmlFooter("Uitleg"))
        Assert.False(SOLVERELHelperClass.HasTinyMCE())
        ' HasTinyMCE looks for a tinyMCE folder in the site; the folder stays for the tests that
        ' follow.
        Directory.CreateDirectory(TestSite.Folder & "tinyMCE")
        Assert.True(SOLVERELHelperClass.HasTinyMCE())
    End Sub

    <Fact> Public Sub ErrorsAndFailedStatementsAreLoggedWhenErrorDebugSaysSo()
        TestSite.Request()
        ' Error2Log appends the exception's type and message to App_Data/Error.log with ErrorDebug
        ' at "Yes".
        SOLVERELHelperClass.Error2Log(New InvalidOperationException("Fout in de test"))
        Assert.Contains("System.InvalidOperationException: Fout in de test", File.ReadAllText(TestSite.Folder & "App_Data/Error.log"))
        TestSite.Setting("ErrorDebug", "SQL")
        Try
            ' ExecuteModifyService returns the error text rather than throwing; with ErrorDebug at
            ' "SQL" it also logs the statement and SQLite's message, and CR characters are removed
            ' before comparing.
            ASPControlFactory.ExecuteModifyService("DELETE FROM ONBEKEND")
            Dim strLog As String = File.ReadAllText(TestSite.Folder & "App_Data/SQL.log")
            Assert.Contains("SQL: DELETE FROM ONBEKEND" & vbLf & "Error: SQLite error" & vbLf & "no such table: ONBEKEND", strLog.Replace(vbCr, ""))
        Finally
            TestSite.Setting("ErrorDebug", "Yes")
        End Try
    End Sub

    <Fact> Public Sub ConditionCommandsKeepOrBlankEachSubcommand()
        ' Each subcommand keeps its trimmed text when its condition holds and becomes ""
        ' otherwise; == ignores case, so "A == a" holds and "a <> A" fails, and text after the
        ' last subcommand comes out as an item of its own.
        Assert.Equal({"een", "", "drie", "", "vijf"}, SOLVERELConditionCommand.ProcessCommand("<subcommand><condition>A == a</condition> een </subcommand>" &
            "<subcommand><condition>a == b</condition>twee</subcommand><subcommand><condition>a <> b</condition>drie</subcommand>" &
            "<subcommand><condition>a <> A</condition>vier</subcommand> vijf "))
    End Sub
End Class
End Namespace
