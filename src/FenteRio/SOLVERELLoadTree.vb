Imports System.Web.UI.WebControls
Namespace FenteRio
''' <summary>
''' Builds ASP.NET TreeView nodes from SQL result rows. The semicolon-separated strOperations list
''' controls whether a "New" node is added and whether selecting a node expands it. strTarget sets
''' the link target for nodes created after it is set.
''' </summary>
Public Class SOLVERELLoadTree
    Protected strFilter As String
    Protected strElements As String = ""
    Protected strOperations As String = ""
    ''' <summary>
    ''' Holds the message of the last exception raised while loading nodes, and is empty until one
    ''' occurs.
    ''' </summary>
    Protected strFoutmelding As String = ""
    ''' <summary>
    ''' The default link target is "_blank". It applies through PopulateNew and the three-argument
    ''' SetNode.
    ''' </summary>
    Public strTarget As String = "_blank"

    ''' <summary>
    ''' Toon de gegevens afkomstig uit SQL
    ''' </summary>
    ''' <param name="Sql">De selectie van gegevens met sleutel en te tonen tekst</param>
    ''' <param name="Sleutel">de naam van het veld waarop je zal selectioneren</param>
    ''' <param name="Display">De naam van de te tonen tekst</param>
    ''' <param name="Modify">De modify url</param>
    ''' <param name="Add">De add pagina</param>
    ''' <param name="rootnode">Onderliggende node</param>
    Public Sub LoadDefaultNode(ByVal Sql As String, ByVal Sleutel As String, ByVal Display As String, ByVal Modify As String, ByVal Add As String, ByVal rootnode As TreeNode)
        ' Same as the full overload, but with an empty image URL on every row node.
        LoadDefaultNode(Sql, Sleutel, Display, Modify, Add, rootnode, "")
    End Sub

    Public Sub LoadDefaultNode(ByVal strSql As String, ByVal strSleutel As String, ByVal strDisplay As String, ByVal strModify As String, ByVal strAdd As String, ByVal rootnode As TreeNode, ByVal strImageUrl As String)
        'Load child nodes

        Dim objRow As New SolverelParameterContainer
        Dim strID As String
        Dim objContentsNode As TreeNode
        Dim objDB As SOLVERELDatabase
        Dim objSupplier As SOLVERELSupplier
        Try
            ' When "Add" appears anywhere in strOperations and an add URL is given, the "New" node
            ' is added before the data rows, so it comes first among the children.
            If strOperations.IndexOf("Add") > -1 And strAdd.Length > 0 Then
                PopulateNew(rootnode, strAdd)
            End If
            objDB = New SOLVERELDatabase
            objDB.OpenConnection(False)
            objSupplier = objDB.ExecuteSupply(strSql, True)
            ' Each row becomes a direct child of rootnode. The strSleutel column gives the node
            ' value and the URL suffix, and the strDisplay column gives the encoded text.
            While objSupplier.Read
                objRow = objSupplier.GetCurrentRow
                strID = objRow.GetItemValue(strSleutel)
                objContentsNode = SetNode(strID, objRow.GetItemValue(strDisplay), strModify)
                objContentsNode.ImageUrl = strImageUrl
                rootnode.ChildNodes.Add(objContentsNode)
            End While
            objDB.CloseConnection(True)
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
            ' Nodes added before a failure stay in the tree, and the error text is kept in
            ' strFoutmelding.
            strFoutmelding = ex.Message
        End Try
    End Sub
    Public Sub LoadDefaultNode(ByVal strSql As String, ByVal strSleutel As String, ByVal strGroup As String, ByVal strDisplay As String, ByVal strModify As String, ByVal strAdd As String, ByVal rootnode As TreeNode)
        ' Same as the grouped overload, but with empty group and row image URLs.
        LoadDefaultNode(strSql, strSleutel, strGroup, strDisplay, strModify, strAdd, rootnode, "", "")
    End Sub

    Public Sub LoadDefaultNode(ByVal strSql As String, ByVal strSleutel As String, ByVal strGroup As String, ByVal strDisplay As String, ByVal strModify As String, ByVal strAdd As String, ByVal rootnode As TreeNode, ByVal strGroupImage As String, ByVal strNodeImage As String)
        'Load child nodes
        Dim objDB As SOLVERELDatabase
        Dim objSupplier As SOLVERELSupplier
        Dim strID As String
        Dim objContentsNode As TreeNode
        Dim objRow As New SolverelParameterContainer
        ' This sentinel value makes the first row open a group. Groups are compared
        ' case-insensitively with the previous row only, so rows must arrive sorted by the group
        ' column. Example: groups A, B, A produce three group nodes.
        Dim strGroupVorige As String = "XYZ"
        Dim objGroupNode As New TreeNode

        Try
            If strOperations.IndexOf("Add") > -1 And strAdd.Length > 0 Then
                PopulateNew(rootnode, strAdd)
            End If
            objDB = New SOLVERELDatabase
            objDB.OpenConnection(False)
            objSupplier = objDB.ExecuteSupply(strSql, True)
            While objSupplier.Read
                objRow = objSupplier.GetCurrentRow

                'Opmaken van de groep-node
                If objRow.GetItemValue(strGroup).ToUpper <> strGroupVorige.ToUpper Then
                    ' The group value is used as both the text and the value of the group node.
                    objGroupNode = New TreeNode(objRow.GetItemValue(strGroup), objRow.GetItemValue(strGroup))
                    objGroupNode.PopulateOnDemand = False
                    objGroupNode.ImageUrl = strGroupImage
                    rootnode.ChildNodes.Add(objGroupNode)
                    strGroupVorige = objRow.GetItemValue(strGroup)
                End If
                'Toevoegen van de lijn-node

                strID = objRow.GetItemValue(strSleutel)
                objContentsNode = SetNode(strID, objRow.GetItemValue(strDisplay), strModify)
                ' The tooltip shows the raw display text, while SetNode HTML-encodes the visible
                ' text.
                objContentsNode.ToolTip = objRow.GetItemValue(strDisplay)
                objContentsNode.ImageUrl = strNodeImage
                ' A row is attached to the most recently opened group node, not looked up by its
                ' group value.
                objGroupNode.ChildNodes.Add(objContentsNode)
            End While
            objDB.CloseConnection(True)
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
            strFoutmelding = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Adds a fixed "New" child using the add.gif image. It opens strUrl in the current strTarget
    ''' and is never populated on demand.
    ''' </summary>
    Protected Sub PopulateNew(ByVal node As TreeNode, ByVal strUrl As String)
        Dim objContentsNode As New TreeNode
        objContentsNode.Value = "New"
        objContentsNode.Text = "New"
        objContentsNode.NavigateUrl = strUrl
        objContentsNode.Target = strTarget
        objContentsNode.ImageUrl = "images/add.gif"
        objContentsNode.PopulateOnDemand = False
        node.ChildNodes.Add(objContentsNode)
    End Sub
    ''' <summary>
    ''' Geef de filter mee
    ''' </summary>
    Public Sub SetFilter(ByVal sFlt As String)
        strFilter = sFlt
    End Sub
    Public Sub AddElement(ByVal sElements As String)
        ' Each call appends the value followed by ";". Example: calls with "Add" and then "Expand"
        ' build "Add;Expand;", which the IndexOf checks search.
        strElements &= sElements & ";"
    End Sub
    Public Sub AddOperation(ByVal sOperations As String)
        strOperations &= sOperations & ";"
    End Sub
    Protected Function GetRootItem(ByVal Text As String, ByVal Value As String, ByVal Image As String) As TreeNode
        ' The root is marked for populate-on-demand and expanded, so its children are supplied
        ' through the TreeView's populate mechanism.
        Dim rootnode As New TreeNode(Text, Value, Image)
        rootnode.PopulateOnDemand = True
        rootnode.Expand()
        Return rootnode
    End Function
    Protected Function GetRootItem(ByVal Text As String, ByVal Value As String) As TreeNode
        Dim rootnode As New TreeNode(Text, Value)
        rootnode.PopulateOnDemand = True
        rootnode.Expand()
        Return rootnode
    End Function

    Public Function SetNode(ByVal strKey As String, ByVal strTitle As String, ByVal strUrl As String, ByVal strImageUrl As String) As TreeNode
        ' Same as the overload below, with populate-on-demand off.
        Return SetNode(strKey, strTitle, strUrl, strImageUrl, False)
    End Function

    Public Function SetNode(ByVal strKey As String, ByVal strTitle As String, ByVal strUrl As String, ByVal strImageUrl As String, ByVal blnPopulateOnDemand As Boolean) As TreeNode
        Dim tn As New TreeNode
        tn.Value = strKey
        tn.Text = System.Web.HttpUtility.HtmlEncode(strTitle)
        ' The link is the URL with the key appended; for example "page?id=" with key "12" gives
        ' "page?id=12". No link is set when the URL is empty, and this overload sets no Target.
        If strUrl.Length > 0 Then tn.NavigateUrl = strUrl & strKey
        tn.PopulateOnDemand = blnPopulateOnDemand
        tn.ImageUrl = strImageUrl
        tn.ToolTip = strTitle
        If strOperations.IndexOf("Expand") > -1 Then tn.SelectAction = TreeNodeSelectAction.Expand
        Return tn
    End Function
    ''' <summary>
    ''' Zet de node
    ''' </summary>
    Public Function SetNode(ByVal strKey As String, ByVal strTitle As String, ByVal strUrl As String, ByVal strImageUrl As String, ByVal blnPopulateOnDemand As Boolean, ByVal strGuid As String) As TreeNode
        Dim tn As New TreeNode
        tn.Value = strKey
        tn.Text = System.Web.HttpUtility.HtmlEncode(strTitle)
        ' The link ends in strGuid rather than strKey, while strKey is still used as the node
        ' value.
        If strUrl.Length > 0 Then tn.NavigateUrl = strUrl & strGuid
        tn.PopulateOnDemand = blnPopulateOnDemand
        tn.ImageUrl = strImageUrl
        tn.ToolTip = strTitle
        If strOperations.IndexOf("Expand") > -1 Then tn.SelectAction = TreeNodeSelectAction.Expand
        Return tn
    End Function
    Public Function SetNode(ByVal strKey As String, ByVal strTitle As String, ByVal strUrl As String) As TreeNode
        Dim tn As New TreeNode
        tn.Value = strKey
        tn.Text = System.Web.HttpUtility.HtmlEncode(strTitle)
        ' This overload always sets a link and the current strTarget, but no image or tooltip.
        tn.NavigateUrl = strUrl & strKey
        tn.Target = strTarget
        tn.PopulateOnDemand = False
        If strOperations.IndexOf("Expand") > -1 Then tn.SelectAction = TreeNodeSelectAction.Expand
        Return tn
    End Function
    Public Sub SetTarget(ByVal target As String)
        ' strTarget is read when each node is created, so changing it affects only nodes created
        ' afterward.
        strTarget = target
    End Sub
End Class
End Namespace
