Imports Xunit

Namespace FenteRio
''' <summary>
''' The form jobs of FormFactory2018: a form from the database, as HTML, filled and saved.
''' </summary>
Public Class FormTests
    Private Shared Function Values(ParamArray arrPairs As String()) As SolverelParameterContainer
        Dim colPara As New SolverelParameterContainer
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            colPara.AddParameter(arrPairs(i), arrPairs(i + 1), "String")
        Next
        Return colPara
    End Function

    <Fact> Public Sub MakeFormReadsTheFormAndItsControls()
        TestSite.Request()
        Dim objForm As New FormFactory2018
        Assert.Equal("", objForm.MakeForm("AANM", Values("sectie", "land")))
        Assert.Equal(2, objForm.colControl.CollectionLength)
        Assert.Equal("INSERT INTO AANMELDING (naam, land) VALUES (#naam#, #land#)", objForm.InsertCommand)
        Assert.Contains("section = 'land'", objForm.colControl.GetControl("land").GetControlSQL())
        Assert.Equal("Form data not found", New FormFactory2018().MakeForm("Onbekend", Values()))
    End Sub

    <Fact> Public Sub Controls2HTMLShowsEachControlThroughItsTemplate()
        TestSite.Request()
        Dim objForm As New FormFactory2018
        objForm.MakeForm("1", Values("sectie", "land"))
        objForm.colControl.SetControlValue("land", "BE")
        Dim strHtml As String = objForm.Controls2HTML()
        Assert.Contains("<tr><td>Naam*</td><td><input type=""text"" required name=""naam""", strHtml)
        Assert.Contains("<option selected value=""BE"" >Belgie</option>", strHtml)
        Assert.Contains("<option value=""NL"" >Nederland</option>", strHtml)
    End Sub

    <Fact> Public Sub ProcessSourceCodeRunsTheStatementWithTheFormValues()
        TestSite.Request()
        Dim objForm As New FormFactory2018
        Assert.True(objForm.ProcessSourceCode("<subcommand>INSERT INTO AANMELDING (naam, land) VALUES (#naam#, #land#)</subcommand>", Values("naam", "O'Brien", "land", "BE")))
        Assert.Equal("BE", ASPControlFactory.Statement2SingleRow("SELECT land FROM AANMELDING WHERE naam = 'O''Brien'", "").GetItemValue("land"))
        Assert.False(objForm.ProcessSourceCode("INSERT INTO ONBEKEND (naam) VALUES (#naam#)", Values("naam", "x")))
        Assert.Contains("no such table: ONBEKEND", ASPControlFactory.ExecuteModifyService("INSERT INTO ONBEKEND (naam) VALUES (1)"))
    End Sub

    <Fact> Public Sub MetaDataComesFromTheTemplateReportRowsAndPageTitle()
        TestSite.Request()
        Dim objForm As New FormFactory2018
        objForm.MakeForm("3", Values())
        Assert.Contains("<h2>Fietsen</h2><h2>Molens</h2>", objForm.Controls2HTML())
        objForm.AddPaginaTitel("PAGETITLE", "Fietsen")
        objForm.AddPaginaTitel("ANDER", "niet")
        Assert.Equal("fiets, molen", objForm.Trefwoorden)
        Assert.Equal("Over molens", objForm.Samenvatting)
        Assert.Equal("Fietsen", objForm.PaginaTitel)
    End Sub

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
        Assert.Equal("<p>a</p><p>b</p>", objViewer.Html)
    End Sub
End Class
End Namespace
