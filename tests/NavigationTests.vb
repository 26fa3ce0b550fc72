Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

Namespace FenteRio
''' <summary>
''' Menus, trees, the tag cloud, the relation matrix and the breadcrumb.
''' </summary>
Public Class NavigationTests
    <Fact> Public Sub MenuLinksEachRowToItsFormOrLink()
        TestSite.Request()
        Dim objMenu As New MenuFactory
        objMenu.SetTarget("_self")
        ' Only the link to default.aspx gets the class text; the other link keeps an empty spot,
        ' seen as two spaces before target.
        objMenu.SetRequestClass("default.aspx", "class='actief'")
        objMenu.Load("hoofd")
        ' Each menu row gives the href, title and text; the form row links to FormManager.aspx
        ' with its webformid.
        Assert.Equal("<li><a href=""default.aspx"" title="""" class='actief' target=""_self"" >Home</a></li>" &
            "<li><a href=""FormManager.aspx?webformid=1"" title=""Meld je aan""  target=""_self"" >Aanmelden</a></li>", objMenu.GetStaticMenu())
        objMenu.ClearStaticMenu()
        ' After clearing the built menu, a template replaces the link markup and #title# takes
        ' each row's text.
        objMenu.SetTemplate("[#title#]")
        objMenu.Load("hoofd")
        Assert.Equal("[Home][Aanmelden]", objMenu.GetStaticMenu())
    End Sub

    Private Shared Function Children(objNode As TreeNode) As String
        ' Joins the texts of a node's direct children with commas, so a whole level fits in one
        ' assertion.
        Return String.Join(",", objNode.ChildNodes.Cast(Of TreeNode).Select(Function(objChild) objChild.Text))
    End Function

    <Fact> Public Sub ExplorerTreeListsTheRecordsOfEachEntity()
        TestSite.Request()
        Dim objTree As New LoadFactoryTreeView
        Dim colItems As New ListItemCollection
        Dim arrEntities As String() = {"Formulier", "Control", "Conditie", "Opzoeklijst", "Menu", "Content", "Cursus", "Gebruiker", "Niveau", "Mailing", "Deelnemer"}
        For Each strEntity As String In arrEntities
            colItems.Add(New ListItem(strEntity & "en", strEntity))
            objTree.AddElement(strEntity)
        Next
        ' Anders is in the list but was never added as an element, so the root gets 11 children,
        ' not 12.
        colItems.Add(New ListItem("Anders", "Anders"))
        objTree.AddOperation("Add")
        Dim objRoot As New TreeNode("Explorer", "Explorer")
        objTree.LoadRootTree(objRoot, colItems)
        Assert.Equal(11, objRoot.ChildNodes.Count)
        ' Populating with False adds no children.
        objTree.PopulateNode(objRoot.ChildNodes(0), False)
        Assert.Equal(0, objRoot.ChildNodes(0).ChildNodes.Count)
        For Each objNode As TreeNode In objRoot.ChildNodes
            ' With True every entity node gets "New" first and at least one record after it.
            objTree.PopulateNode(objNode, True)
            Assert.Equal("New", objNode.ChildNodes(0).Text)
            Assert.True(objNode.ChildNodes.Count > 1, objNode.Value)
        Next
        Assert.Equal("New,Aanmelding,Berekening,Bouwer,Brief,Contact,Informatie,Overzicht", Children(objRoot.ChildNodes(0)))
        ' The first record of Formulier links to the explorer page with entity=webform and its
        ' ffid.
        Assert.Equal("FormFactoryExplorer.aspx?mode=DISPLAY&entity=webform&ffid=1", objRoot.ChildNodes(0).ChildNodes(1).NavigateUrl)
        ' The same populate call also fills the nodes below a Control record.
        Assert.Equal("naam,land,geboren,opslaan,lees,mail,beheer", Children(objRoot.ChildNodes(1).ChildNodes(1)))
        Assert.Equal("New,entity_type,land", Children(objRoot.ChildNodes(3)))
        Dim objFiltered As New LoadFactoryTreeView
        objFiltered.SetFilter("Bou")
        ' A second tree filtered on "Bou" adds to the node's children instead of replacing them,
        ' so the match shows at the end.
        objFiltered.PopulateNode(objRoot.ChildNodes(0), True)
        Assert.EndsWith(",Bouwer", Children(objRoot.ChildNodes(0)))
    End Sub

    <Fact> Public Sub RepositoryTreeListsPackagesDiagramsElementsAndEntityTypes()
        TestSite.Request()
        Dim objTree As New LoadTreeView
        ' One semicolon-separated string adds three element kinds and the entity type business
        ' actor.
        objTree.AddElement("Package;Diagram;Element;business actor")
        Dim objRoot As New TreeNode("Repository", "Repository")
        ' With False the root gets the package root, whose value is RootPackage.
        objTree.PopulateNode(objRoot, False)
        Dim objPackages As TreeNode = objRoot.ChildNodes(0)
        Assert.Equal("RootPackage", objPackages.Value)
        objTree.PopulateNode(objPackages, True)
        Assert.Equal("Model", Children(objPackages))
        Assert.Equal("Processen", Children(objPackages.ChildNodes(0)))
        ' Packages nest Model, then Processen, which holds a diagram and two elements; element
        ' links use module=element and the id, 10 for Klant.
        Assert.Equal("Overzicht,Klant,Order", Children(objPackages.ChildNodes(0).ChildNodes(0)))
        Assert.Equal("FrmDetail.aspx?module=element&id=10", objPackages.ChildNodes(0).ChildNodes(0).ChildNodes(1).NavigateUrl)
        For Each strRoot As String In {"Diagram", "Archimate"}
            objRoot.ChildNodes.Add(New TreeNode(strRoot, strRoot))
            objTree.PopulateNode(objRoot.ChildNodes(objRoot.ChildNodes.Count - 1), True)
        Next
        Assert.Equal("Overzicht", Children(objRoot.ChildNodes(1)))
        Assert.Equal("Business actor", Children(objRoot.ChildNodes(2)))
        ' The entity type shows capitalized, and its image path replaces the space with an
        ' underscore.
        Assert.Equal("javarchimate/archimate/images/business_actor.png", objRoot.ChildNodes(2).ChildNodes(0).ImageUrl)
        ' With rootpackage_id 1 a RootPackage node lists the packages inside package 1, so
        ' Processen shows and Model does not.
        objTree.rootpackage_id = "1"
        Dim objSub As New TreeNode("Package", "RootPackage")
        objTree.PopulateNode(objSub, True)
        Assert.Equal("Processen", Children(objSub))
    End Sub

    <Fact> Public Sub TagCloudCountsTheTermsIntoClasses()
        TestSite.Request()
        ' The recursive CTE gives 11 rows of zee, then one row holding two comma-separated terms,
        ' one term with a leading space and a capital, and a NULL row.
        Dim strSql As String = "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 11) SELECT 'zee' AS termen FROM n " &
            "UNION ALL SELECT 'fiets, molen' UNION ALL SELECT ' Fiets' UNION ALL SELECT NULL"
        ' Trace: fiets counts 2, as space and case are dropped, molen 1 and zee 11, giving classes
        ' 2, 1 and 5; terms come alphabetically, capitalized in the text and lowercase in the
        ' link, and True adds target='_blank'.
        Assert.Equal("<a class='tagcloud2' target='_blank' href='zoek.aspx?q=fiets' >Fiets</a> <a class='tagcloud1' target='_blank' href='zoek.aspx?q=molen' >Molen</a> " &
            "<a class='tagcloud5' target='_blank' href='zoek.aspx?q=zee' >Zee</a> ", New SOLVERELTagCloud(strSql, "termen", "zoek.aspx?q=", True).Load())
        Dim objCloud As New SOLVERELTagCloud("SELECT 'a, bb' AS t", "t", "#")
        objCloud.SetTemplate("[#key#]")
        ' The one-letter term a is left out, and bb fills #key#.
        Assert.Equal("[bb]", objCloud.Load())
        ' & and the quote are HTML-encoded in both link and text; the doubled quote in the SQL
        ' literal is one quote in the value.
        Assert.Equal("<a class='tagcloud1' href='#r&amp;b' >R&amp;b</a> <a class='tagcloud1' href='#rock&#39;n roll' >Rock&#39;n roll</a> ",
            New SOLVERELTagCloud("SELECT 'r&b, rock''n roll' AS t", "t", "#").Load())
    End Sub

    Private Class Matrix
        Inherits SOLVERELMatrixPresentation
        ''' <summary>
        ''' Runs the presentation's building steps in this order against a plain Control and renders
        ''' it to a string.
        ''' </summary>
        Public Function Render() As String
            Dim objPage As New Control
            SetControls(objPage.Controls)
            SetHorizontals("10, 11")
            Dim objDB As New SOLVERELDatabase
            objDB.OpenConnection(False)
            SetHeader()
            ' The header columns are the t_object names in object_id order.
            BuildHeader(objDB.ExecuteSupply("SELECT name AS title FROM t_object ORDER BY object_id", True))
            ' Each connector becomes a key of the form [V start H end], built in SQL from its two
            ' object ids.
            BuildCellsList(objDB.ExecuteSupply("SELECT '[V' || start_object_id || 'H' || end_object_id || ']' AS sleutels FROM t_connector", True))
            CreateRowElement("10", "Klant")
            CreateRowElement("11", "Order")
            SetFooter()
            objDB.CloseConnection(True)
            Dim objWriter As New StringWriter
            objPage.RenderControl(New HtmlTextWriter(objWriter))
            Return objWriter.ToString
        End Function
    End Class

    <Fact> Public Sub MatrixShowsTheConnectorTypeWhereTwoElementsAreRelated()
        TestSite.Request()
        ' A cell shows the connector type where a connector runs from the row's object to the
        ' column's, and "--" elsewhere.
        Assert.Equal("<table class='table table-bordered  table-striped table-condensed' > <thead class=""thead-dark""><tr><th>&nbsp;</th><th>Klant</th><th>Order</th></tr></thead>" &
            "<tr><td width='33%'>Klant</td><td align='center' >--</td><td align='center' >Association</td></tr>" &
            "<tr><td width='33%'>Order</td><td align='center' >--</td><td align='center' >--</td></tr></table><br />", New Matrix().Render())
    End Sub

    <Fact> Public Sub BreadcrumbLinksUpThePackageChain()
        TestSite.Request()
        ' The trail runs from the top package down to the element, each step a link followed by "
        ' | ".
        Assert.Equal("<span class=""label label-primary""><a href='FrmDetail.aspx?module=PACKAGE&id=1' >Model</a> | <a href='FrmDetail.aspx?module=PACKAGE&id=2' >Processen</a> | " &
            "<a href='FrmDetail.aspx?module=ELEMENT&id=10' >Klant</a> | </span>", SOLVERELHelperClass.KruimelSpoor("ELEMENT", "10"))
        Assert.Contains("Processen | <a href='FrmDetail.aspx?module=ELEMENT&id=10' >Klant</a>", SOLVERELHelperClass.KruimelSpoor("ELEMENT", "10", True))
        Assert.EndsWith("<a href='FrmDetail.aspx?module=DIAGRAM&id=20' >Overzicht</a> | </span>", SOLVERELHelperClass.KruimelSpoor("DIAGRAM", "20"))
        Assert.EndsWith("<a href='FrmDetail.aspx?module=PACKAGE&id=2' >Processen</a> | </span>", SOLVERELHelperClass.KruimelSpoor("PACKAGE", "2"))
        ' An id that is not a plain number gives no trail.
        Assert.Equal("", SOLVERELHelperClass.KruimelSpoor("ELEMENT", "10 OR 1=1"))
        ' The database is shared by later tests, so the Finally block restores the package's name.
        ASPControlFactory.ExecuteModifyService("UPDATE t_package SET name = 'R&D' WHERE package_id = 2")
        Try
            ' The & in the name is HTML-encoded, in the trail and in the tree text alike.
            Assert.EndsWith("<a href='FrmDetail.aspx?module=PACKAGE&id=2' >R&amp;D</a> | </span>", SOLVERELHelperClass.KruimelSpoor("PACKAGE", "2"))
            Dim objTree As New LoadTreeView
            objTree.AddElement("Package")
            objTree.rootpackage_id = "1"
            Dim objModel As New TreeNode("Model", "RootPackage")
            objTree.PopulateNode(objModel, True)
            Assert.Equal("R&amp;D", Children(objModel))
        Finally
            ASPControlFactory.ExecuteModifyService("UPDATE t_package SET name = 'Processen' WHERE package_id = 2")
        End Try
    End Sub
End Class
End Namespace
