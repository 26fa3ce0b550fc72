Imports System.IO
Imports Xunit

Namespace FenteRio
''' <summary>
''' HTMLReport.VerwerkReport for each report type, with the files that the mail merge and RTF reports write.
''' </summary>
Public Class ReportTests
    ''' <summary>
    ''' Three rows in two groups, with a NULL nr in the last row; a NULL cell shows as &amp;nbsp;.
    ''' </summary>
    Private Const GroupSql As String = "SELECT 'A' AS groep, 'x' AS sub, 1 AS nr UNION ALL SELECT 'A', 'y', 2 UNION ALL SELECT 'B', 'y', NULL"

    ''' <summary>
    ''' Builds a control of the given type around the SQL; without a container an empty one is
    ''' passed.
    ''' </summary>
    Private Shared Function Report(strType As String, strSql As String, Optional objPC As SolverelParameterContainer = Nothing) As String
        Dim objReport As New HTMLReport
        objReport.Control = New SOLVERELControl
        objReport.Control.ControlType = strType
        objReport.Control.SetControlSQL(strSql)
        Return objReport.VerwerkReport(If(objPC, New SolverelParameterContainer))
    End Function

    <Fact> Public Sub ListAndGroupReportsShowTheRowsUnderTheirGroups()
        TestSite.Request()
        ' Report types match regardless of case: "List report" here, "LIST REPORT" further on.
        Assert.Equal("<TABLE>" & vbCrLf & "<TR><TH>groep</TH><TH>sub</TH><TH>nr</TH></TR><TR><TD>A</TD><TD>x</TD><TD>1</TD></TR>" &
            "<TR><TD>A</TD><TD>y</TD><TD>2</TD></TR><TR><TD>B</TD><TD>y</TD><TD>&nbsp;</TD></TR></TABLE>", Report("List report", GroupSql))
        ' Each new value of the first column opens a heading and a sortable table, and that column
        ' is left out of the table.
        Assert.Equal("<H1>A</H1><TABLE CLASS='sortable' ID='list' >" & vbCrLf & "<TR><TH>sub</TH><TH>nr</TH></TR><TR><TD VALIGN='top' >x</TD><TD VALIGN='top' >1</TD></TR>" &
            "<TR><TD VALIGN='top' >y</TD><TD VALIGN='top' >2</TD></TR></TABLE><H1>B</H1><TABLE CLASS='sortable' ID='list' >" & vbCrLf &
            "<TR><TH>sub</TH><TH>nr</TH></TR><TR><TD VALIGN='top' >y</TD><TD VALIGN='top' >&nbsp;</TD></TR></TABLE>", Report("GROUP REPORT", GroupSql))
        ' Headings come from the first two columns; a change in the second repeats the first's
        ' heading.
        Dim strDouble As String = Report("DOUBLE GROUP REPORT", GroupSql)
        Assert.Contains("<H1>A</H1><H2>x</H2><TABLE CLASS='sortable' ID='list' >" & vbCrLf & "<TR><TH>nr</TH></TR><TR><TD VALIGN='top' >1</TD></TR></TABLE>", strDouble)
        Assert.Contains("</TABLE><H1>A</H1><H2>y</H2>", strDouble)
        Assert.Contains("</TABLE><H1>B</H1><H2>y</H2>", strDouble)
    End Sub

    <Fact> Public Sub MailMergeReportsWriteTheRowsToTheirDownloads()
        TestSite.Request()
        ' Each run writes a file of its own: a second user's report leaves the first one's rows alone.
        Dim strLink As String = Report("MAILMERGE REPORT", GroupSql)
        Dim strXmlLink As String = Report("MAILMERGE XMLREPORT", GroupSql)
        ' Another run gives another file, so the link differs.
        Assert.NotEqual(strLink, Report("MAILMERGE REPORT", "SELECT 'C' AS groep"))
        Assert.NotEqual(strXmlLink, Report("MAILMERGE XMLREPORT", "SELECT 'C' AS groep"))
        ' The .xls download holds tab-separated lines, header first; the NULL nr leaves an empty
        ' last field.
        Assert.Matches("^<A HREF=""upload/download\w+\.xls"" download target='_blank' >Download bestand</A>\r\n$", strLink)
        ' The file's path is the text between the first two double quotes of the link.
        Assert.Equal({"groep" & vbTab & "sub" & vbTab & "nr", "A" & vbTab & "x" & vbTab & "1", "A" & vbTab & "y" & vbTab & "2", "B" & vbTab & "y" & vbTab},
            File.ReadAllLines(TestSite.Folder & strLink.Split(""""c)(1)))
        Assert.Matches("^<A HREF=""upload/download\w+\.xml"" target='_blank' download >Download bestand</A>\r\n$", strXmlLink)
        Dim objDS As New DataSet
        objDS.ReadXml(TestSite.Folder & strXmlLink.Split(""""c)(1))
        ' The XML download reads back as one table of three rows.
        Assert.Equal(3, objDS.Tables(0).Rows.Count)
        Assert.Equal("y", objDS.Tables(0).Rows(2)("sub"))
    End Sub

    <Fact> Public Sub RtfReportMergesTheRowAndTheFormsReportsIntoItsTemplate()
        TestSite.Request("webformid=BRIEF")
        Dim objPC As SolverelParameterContainer = FormTests.Values("formtitle", "Brief", "webformid", "7")
        Dim strSql As String = "SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1"
        ' Without a template in App_Data the report ends with the missing file's name.
        Assert.EndsWith("Brief.rtf NIET gevonden", Report("RTF REPORT", strSql, objPC))
        ' The template is read through the app_data link: @@naam@@ and #land# take the row's
        ' values, #lijst# the row tab-separated, and #etiket# each value followed by \par.
        File.WriteAllText(TestSite.Folder & "App_Data/Brief.rtf", "{\rtf1 Beste @@naam@@ uit #land#: #lijst#Etiket: #etiket#}")
        Dim strLink As String = Report("RTF REPORT", strSql, objPC)
        Assert.StartsWith("<A HREF=""upload/", strLink)
        Dim strRtf As String = File.ReadAllText(TestSite.Folder & strLink.Split(""""c)(1))
        Assert.Equal("{\rtf1 Beste Jan uit NL: " & vbCrLf & "Jan \tab NL" & vbCrLf & " \par Etiket: Jan \par NL \par  \par }", strRtf)
    End Sub

    <Fact> Public Sub ReportsAndViewersWithoutRows()
        TestSite.Request()
        Const NoRows As String = "SELECT naam FROM AANMELDING WHERE aanmeldingid = -1"
        ' Without rows a list report still gives its table tags, a group report only the closing
        ' tag, and detail and template reports nothing.
        Assert.Equal("<TABLE>" & vbCrLf & "</TABLE>", Report("LIST REPORT", NoRows))
        Assert.Equal("</TABLE>", Report("GROUP REPORT", NoRows))
        Assert.Equal("", Report("DETAIL REPORT", NoRows))
        Assert.Equal("", Report("TEMPLATE REPORT", NoRows))
        Dim objControl As New SOLVERELControl
        objControl.SetControlSQL(NoRows)
        Assert.Equal("", objControl.MakeListViewer())
        Assert.Equal("<div class=""row"" ></div>", objControl.MakeBulletListviewer())
        Assert.EndsWith("<h2>Geen gegevens gevonden, mogelijk vanwege autorisatiebeperkingen</h2>", objControl.MakeDetailviewer())
        ' Without rows the group box gives a hidden input with an empty value and a message naming
        ' the label.
        Assert.Equal("<input type=""hidden"" name='x' value="""" >Geen gegevens gevonden voor Leeg<br />", New HTMLControlBuilder("2", "").MakeTableGroupBox("x", NoRows, "", "Leeg"))
    End Sub
End Class
End Namespace
