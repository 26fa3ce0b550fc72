Imports System.Configuration
Imports Mono.Data.Sqlite

Namespace FenteRio
''' <summary>
''' De database-laag op SQLite: een verbinding, eventueel met transactie, die queries als
''' SOLVERELSupplier teruggeeft en wijzigingen met de formulierwaarden als parameters uitvoert.
''' </summary>
Public Class SOLVERELDatabase
    Private objConnection As SqliteConnection
    Private objTransaction As SqliteTransaction
    Private colSuppliers As New List(Of SOLVERELSupplier)
    Private blnDataSet As Boolean = False
    Private strError As String = ""

    Public Sub New()
        Me.New("")
    End Sub

    ''' <summary>
    ''' Een lege of ontbrekende connectionstring geeft die van de instelling connectionstring.
    ''' </summary>
    Public Sub New(ByVal strConnection As String)
        If String.IsNullOrEmpty(strConnection) Then strConnection = ConfigurationManager.AppSettings("connectionstring")
        objConnection = New SqliteConnection(strConnection)
    End Sub

    Public Sub OpenConnection(Optional ByVal blnTransaction As Boolean = False)
        If objConnection.State <> ConnectionState.Open Then objConnection.Open()
        If blnTransaction And objTransaction Is Nothing Then objTransaction = objConnection.BeginTransaction()
    End Sub

    ''' <summary>
    ''' Sluit de open suppliers en de verbinding; True legt een open transactie vast, False draait haar terug.
    ''' </summary>
    Public Sub CloseConnection(Optional ByVal blnCommit As Boolean = False)
        For Each objSupplier As SOLVERELSupplier In colSuppliers
            objSupplier.CloseReader()
        Next
        colSuppliers.Clear()
        If objTransaction IsNot Nothing Then
            If blnCommit Then objTransaction.Commit() Else objTransaction.Rollback()
            objTransaction = Nothing
        End If
        objConnection.Close()
    End Sub

    ''' <summary>
    ''' De volgende ExecuteSupply vult een DataSet.
    ''' </summary>
    Public Sub SupplierIsDataSet()
        blnDataSet = True
    End Sub

    ''' <summary>
    ''' Voert een query uit: met blnForward True worden de rijen voorwaarts gelezen, anders (of na
    ''' SupplierIsDataSet) in een DataSet gevuld. Een fout geeft een supplier zonder rijen, en
    ''' GetErrorMessage de melding.
    ''' </summary>
    Public Function ExecuteSupply(ByVal strSql As String, ByVal blnForward As Boolean) As SOLVERELSupplier
        Dim objSupplier As SOLVERELSupplier
        Dim objDS As New DataSet
        Try
            Dim objCommand As New SqliteCommand(strSql, objConnection, objTransaction)
            If blnForward And Not blnDataSet Then
                objSupplier = New SOLVERELSupplier(objCommand.ExecuteReader(), Nothing)
            Else
                Dim objAdapter As New SqliteDataAdapter(objCommand)
                objAdapter.Fill(objDS)
                objSupplier = New SOLVERELSupplier(objDS.CreateDataReader(), objDS)
            End If
            strError = ""
        Catch ex As Exception
            strError = ex.Message
            SOLVERELHelperClass.SQL2Log(strSql, strError)
            objSupplier = New SOLVERELSupplier(New DataTable().CreateDataReader(), objDS)
        End Try
        blnDataSet = False
        colSuppliers.Add(objSupplier)
        Return objSupplier
    End Function

    ''' <summary>
    ''' Voert een INSERT, UPDATE of DELETE uit. Elke #naam# of '#naam#' van colPara in de statement wordt als
    ''' parameter met de waarde meegegeven, -9999 en NULL als database-NULL. False bij een fout, waarvan
    ''' GetErrorMessage de melding geeft.
    ''' </summary>
    Public Function ExecuteModify(ByVal strSql As String, ByVal colPara As SolverelParameterContainer) As Boolean
        Try
            Dim objCommand As New SqliteCommand("", objConnection, objTransaction)
            For i As Integer = 1 To colPara.GetItemCount
                Dim strPlaceholder As String = "#" & colPara.GetItemName(i) & "#"
                If strSql.IndexOf(strPlaceholder, StringComparison.OrdinalIgnoreCase) > -1 Then
                    strSql = SolverelParameterContainer.ReplaceText(SolverelParameterContainer.ReplaceText(strSql, "'" & strPlaceholder & "'", "@p" & i), strPlaceholder, "@p" & i)
                    Dim strValue As String = colPara.GetItemValue(colPara.GetItemName(i))
                    objCommand.Parameters.AddWithValue("@p" & i, IIf(strValue = "-9999" Or strValue = "NULL", DBNull.Value, strValue))
                End If
            Next
            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()
            strError = ""
            Return True
        Catch ex As Exception
            strError = ex.Message
            SOLVERELHelperClass.SQL2Log(strSql, strError)
            Return False
        End Try
    End Function

    Public Function GetErrorMessage() As String
        Return strError
    End Function
End Class

''' <summary>
''' De rijen van een query, voorwaarts of uit een DataSet.
''' </summary>
Public Class SOLVERELSupplier
    Private objReader As IDataReader
    Private objDataSet As DataSet

    Public Sub New(ByVal objR As IDataReader, ByVal objDS As DataSet)
        objReader = objR
        objDataSet = objDS
    End Sub

    Public Function Read() As Boolean
        Return Not objReader.IsClosed AndAlso objReader.Read()
    End Function

    ''' <summary>
    ''' Een database-NULL wordt de tekst "NULL".
    ''' </summary>
    Private Function Field2Text(ByVal i As Integer) As String
        If objReader.IsDBNull(i) Then Return "NULL"
        Return Convert.ToString(objReader.GetValue(i))
    End Function

    Public Function GetCurrentRow() As SolverelParameterContainer
        Dim colRow As New SolverelParameterContainer
        For i As Integer = 0 To objReader.FieldCount - 1
            colRow.AddParameter(objReader.GetName(i), Field2Text(i), objReader.GetFieldType(i).Name)
        Next
        Return colRow
    End Function

    ''' <summary>
    ''' De eerste kolom als "Value", de tweede als "Display".
    ''' </summary>
    Public Function GetCurrentRowAsLookup() As Collection
        Dim colRow As New Collection
        colRow.Add(Field2Text(0), "Value")
        colRow.Add(Field2Text(1), "Display")
        Return colRow
    End Function

    Public Function GetDataSet() As DataSet
        Return objDataSet
    End Function

    Public Sub CloseReader()
        If Not objReader.IsClosed Then objReader.Close()
    End Sub
End Class
End Namespace
