' Builds a repository browser TreeView over package, diagram and object tables, plus a WEBCONTENT
' branch. PopulateNode is the entry point: Repository and Archimate nodes are filled on every
' call, and the other kinds only on a postback. PopulatePackage fills a package node recursively
' with sub-packages, diagrams and elements, depending on which words appear in strElements.
' PopulateDiagram and PopulateElement turn each row into a child through SetNode. Errors are
' swallowed by empty Catch blocks, so a failing query leaves a node with fewer children or none.
Imports System.Web.UI.WebControls


Namespace FenteRio


    Public Class LoadTreeView
        Inherits SOLVERELLoadTree

        ''' <summary>
        ''' Parent id that defines the RootPackage level. It is placed unquoted into the SQL in
        ''' PopulatePackage, so it has to stay a numeric string.
        ''' </summary>
        Public rootpackage_id As String = "0"
        ''' <summary>
        ''' Used by the databases opened in PopulateDiagram, PopulatePackage and PopulateElement.
        ''' LoadComponentTree uses the parameterless constructor instead.
        ''' </summary>
        Public Connectionstring As String


        Public Sub LoadRepositoryTree(oNode As TreeNode)

            ' The node value RootPackage is what later makes PopulatePackage filter on parent_id =
            ' rootpackage_id.
            If strElements.IndexOf("Package") > -1 Then
                Dim oNodePackage As TreeNode = GetRootItem("Package", "RootPackage", "images/appl.gif")
                oNode.ChildNodes.Add(oNodePackage)
            End If

            oNode.Expand()
        End Sub
        Public Sub LoadRootTree(oNode As TreeNode)
            LoadRepositoryTree(oNode)
        End Sub

        ''' <summary>
        ''' Lists the entity types (WEBCODELIST section entity_type) whose searchcode is found in
        ''' strElements. Each child gets Value "Entity_type" and an image path built from searchcode
        ''' with spaces turned into underscores, so 'Business Actor' gives Business_Actor.png.
        ''' PopulateOnDemand makes the TreeView request the child's contents when it is expanded.
        ''' </summary>
        Public Sub LoadComponentTree(rootNode As TreeNode)
            Dim objParaColl As New SolverelParameterContainer
            Try
                Dim strSql As String
                Dim objSupplier As SOLVERELSupplier
                Dim objDatabase As New SOLVERELDatabase()
                objDatabase.OpenConnection(False)
                strSql = "SELECT [searchcode],[description] FROM WEBCODELIST WHERE [section]='entity_type' ORDER BY 2"
                objSupplier = objDatabase.ExecuteSupply(strSql, True)

                While objSupplier.Read()
                    objParaColl = objSupplier.GetCurrentRow()
                    If strElements.IndexOf(objParaColl.GetItemValue("searchcode")) > -1 Then
                        Dim tvnItem As New TreeNode(objParaColl.GetItemValue("description"), "Entity_type", $"javarchimate/archimate/images/{objParaColl.GetItemValue("searchcode").Replace(" ", "_")}.png")
                        tvnItem.PopulateOnDemand = True
                        rootNode.ChildNodes.Add(tvnItem)
                    End If
                End While

                objDatabase.CloseConnection(True)

            Catch
            End Try

            ' Also runs after an exception, so rows added before the failure stay visible in an
            ' expanded node.
            rootNode.Expand()
        End Sub

        ''' <summary>
        ''' The checks are separate Ifs, not an ElseIf chain. Nodes matched by Text keep a numeric
        ''' id in Value, which the Populate methods read through SqlNumber as a package or diagram
        ''' id.
        ''' </summary>
        Public Sub PopulateNode(oNode As TreeNode, blnPostBack As Boolean)
            If oNode.Value = "Repository" Then
                LoadRootTree(oNode)
            End If

            If oNode.Value = "Archimate" Then
                LoadComponentTree(oNode)
            End If

            If blnPostBack Then
                If oNode.Value = "Diagram" Or oNode.Text = "Diagram in package" Then
                    PopulateDiagram(oNode)
                End If

                If oNode.Value = "Package" Or oNode.Value = "RootPackage" Or oNode.Text = "Subpackage" Then
                    PopulatePackage(oNode)
                End If

                If oNode.Value = "Element" Or oNode.Text = "Element in package" Or oNode.Text = "Element in diagram" Then
                    PopulateElement(oNode)
                End If

                If oNode.Value = "Content" Then
                    ' The last condition reverses a normal LIKE. strElements is the text and '%' &
                    ' projectsection & '%' is the pattern, so a row is kept when its
                    ' projectsection occurs inside strElements, for example projectsection 'HR'
                    ' with strElements 'Sales,HR'.
                    Dim strSQL As String = "SELECT webcontentid, projectsection, pagetitle FROM WEBCONTENT WHERE projectsection IS NOT NULL AND pagetitle LIKE '%" & SqlText(strFilter) & "%' AND '" & strElements & "' LIKE '%' & [projectsection] & '%'  ORDER BY 2, 3"
                    LoadDefaultNode(strSQL, "webcontentid", "projectsection", "pagetitle", "CMSForm.aspx?webformid=50027&webcontentid=", "CMSForm.aspx?webformid=415", oNode)
                End If

            End If

        End Sub

        ''' <summary>
        ''' A node with Value "Diagram" lists every matching diagram. Any other node is treated as a
        ''' package id and lists only that package's diagrams. The join drops diagrams whose
        ''' package_id has no t_package row.
        ''' </summary>
        Private Sub PopulateDiagram(rootNode As TreeNode)

            Dim objParaColl As New SolverelParameterContainer

            Try
                Dim strSql As String
                Dim objSupplier As SOLVERELSupplier
                Dim objDatabase As SOLVERELDatabase
                If rootNode.Value = "Diagram" Then
                    strSql = "SELECT diagram_id, t_diagram.name FROM t_diagram, t_package WHERE t_diagram.package_id = t_package.package_id AND t_diagram.name LIKE '%" & SqlText(strFilter) & "%' ORDER BY t_diagram.name "

                Else
                    ' SqlNumber turns a non-numeric Value into NULL, and package_id = NULL matches
                    ' no rows, so such a node simply gets no diagrams.
                    strSql = "SELECT diagram_id, t_diagram.name FROM t_diagram, t_package WHERE t_diagram.package_id = t_package.package_id AND t_diagram.package_id= " &
                             SqlNumber(rootNode.Value) & " AND t_diagram.name LIKE '%" & SqlText(strFilter) & "%'  ORDER BY t_diagram.name "
                End If
                objDatabase = New SOLVERELDatabase(Connectionstring)
                objDatabase.OpenConnection(False)

                objSupplier = objDatabase.ExecuteSupply(strSql, True)

                While objSupplier.Read()
                    objParaColl = objSupplier.GetCurrentRow()
                    Dim oNode = SetNode(objParaColl.GetItemValue("diagram_id"), objParaColl.GetItemValue("name"), "FrmDetail.aspx?module=diagram&id=", "images/print.gif")
                    rootNode.ChildNodes.Add(oNode)
                End While
                objDatabase.CloseConnection(True)

            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Recursive: each package row becomes a child that is filled with its own subpackages,
        ''' diagrams and elements before it is added. One call therefore loads the whole subtree
        ''' below rootNode and runs a query per package for each enabled kind. Each level opens its
        ''' own connection while the caller's reader is still open.
        ''' </summary>
        Private Sub PopulatePackage(rootNode As TreeNode)
            Dim objParaColl As New SolverelParameterContainer

            Try
                If strElements.IndexOf("Package") > -1 Then

                    Dim strSql As String
                    Dim objSupplier As SOLVERELSupplier

                    Dim objDatabase As SOLVERELDatabase
                    Select Case rootNode.Value
                        ' Package ignores the hierarchy and ordering is by tpos. RootPackage
                        ' restricts to parent_id = rootpackage_id. Any other value is the parent's
                        ' id, and ordering is by name instead of tpos.
                        Case "Package"
                            strSql = "SELECT package_id, name FROM t_package WHERE name LIKE '%" & SqlText(strFilter) & "%'  ORDER BY tpos "
                        Case "RootPackage"
                            ' The placeholders are in reverse of argument order: {1} is the filter
                            ' and {0} is rootpackage_id.
                            strSql = String.Format("SELECT package_id, name FROM t_package  WHERE  name LIKE '%{1}%' AND  parent_id= {0} order by tpos ", rootpackage_id, SqlText(strFilter))
                        Case Else

                            strSql = "SELECT package_id, name FROM t_package  WHERE  name LIKE '%" &
                        SqlText(strFilter) & "%' AND parent_id=" & SqlNumber(rootNode.Value) & " order by name "

                    End Select

                    objDatabase = New SOLVERELDatabase(Connectionstring)
                    objDatabase.OpenConnection(False)

                    objSupplier = objDatabase.ExecuteSupply(strSql, True)

                    While objSupplier.Read()
                        objParaColl = objSupplier.GetCurrentRow()
                        Dim oNodePackage = SetNode(objParaColl.GetItemValue("package_id"), objParaColl.GetItemValue("name"), "FrmDetail.aspx?module=package&id=",
                        "images/package.gif", False)
                        ' The nested calls take whatever Value SetNode gave the new node as their
                        ' parent or package id.
                        If strElements.IndexOf("Package") > -1 Then
                            Call PopulatePackage(oNodePackage)
                        End If
                        If strElements.IndexOf("Diagram") > -1 Then
                            Call PopulateDiagram(oNodePackage)
                        End If
                        If strElements.IndexOf("Element") > -1 Then
                            Call PopulateElement(oNodePackage)
                        End If
                        rootNode.ChildNodes.Add(oNodePackage)
                    End While
                    objDatabase.CloseConnection(True)

                End If

            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Value "Element" lists every named, stereotyped, non-package object. Text 'Element in
        ''' diagram' lists the objects placed on the diagram whose id is in Value. Otherwise Value
        ''' is a package id, and that package's non-package objects are listed.
        ''' </summary>
        Private Sub PopulateElement(rootNode As TreeNode)
            Dim objParaColl As New SolverelParameterContainer
            Try
                Dim strSql As String
                Dim objSupplier As SOLVERELSupplier
                Dim objDatabase As New SOLVERELDatabase(Connectionstring)

                objDatabase.OpenConnection(False)
                If rootNode.Value = "Element" Then
                    strSql = "SELECT t_object.object_id, t_object.name, t_object.stereotype FROM t_object, t_package WHERE t_object.package_id = t_package.package_id AND t_object.name IS NOT NULL AND t_object.stereotype IS NOT NULL AND [Object_Type] <> 'Package' AND t_object.name LIKE '%" &
                        SqlText(strFilter) & "%'  ORDER BY name "
                Else
                    If rootNode.Text = "Element in diagram" Then
                        strSql = "SELECT [t_object].object_id, [t_object].name, [t_object].[stereotype] FROM [t_diagramobjects], [t_object], [t_package] WHERE t_object.package_id = t_package.package_id AND #gebruikersoort# AND [t_diagramobjects].object_id = [t_object].object_id AND [t_diagramobjects].diagram_id=" & SqlNumber(rootNode.Value) &
                            " AND t_object.name LIKE '%" & SqlText(strFilter) & "%'  ORDER BY t_object.name "
                    Else
                        strSql = "SELECT [t_object].object_id, [t_object].name, [t_object].[stereotype] FROM [t_object], [t_package] WHERE t_object.package_id = t_package.package_id AND [t_object].[package_id]=" & SqlNumber(rootNode.Value) &
                            " AND [Object_Type] <> 'Package' AND [t_object].name LIKE '%" & SqlText(strFilter) & "%'  order by [t_object].name "
                    End If

                End If

                objSupplier = objDatabase.ExecuteSupply(strSql, True)

                While objSupplier.Read()
                    objParaColl = objSupplier.GetCurrentRow()

                    Dim oNode = SetNode(objParaColl.GetItemValue("object_id"), objParaColl.GetItemValue("name"), "FrmDetail.aspx?module=element&id=", "images/element.gif")
                    rootNode.ChildNodes.Add(oNode)
                End While

                objDatabase.CloseConnection(True)

            Catch
            End Try
        End Sub

        Private Shared Function SqlText(strValue As String) As String
            If strValue Is Nothing Then Return strValue
            Return strValue.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Round-trips the value through Long so only a plain integer reaches the SQL. ' 42 '
        ''' parses, because surrounding whitespace is allowed, and becomes 42, while 'abc', an empty
        ''' string or Nothing becomes the keyword NULL.
        ''' </summary>
        Private Shared Function SqlNumber(strValue As String) As String
            Dim lngValue As Long
            If Not Long.TryParse(strValue, lngValue) Then Return "NULL"
            Return lngValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
