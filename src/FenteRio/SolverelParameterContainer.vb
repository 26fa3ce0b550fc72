Imports System.Text.RegularExpressions

Namespace FenteRio
''' <summary>
''' Een lijst van benoemde waarden, genummerd vanaf 1; namen worden zonder onderscheid van hoofdletters gezocht.
''' </summary>
Public Class SolverelParameterContainer
    Private colParameters As New List(Of SOLVERELParameter)

    Public ReadOnly Property PCCollection As List(Of SOLVERELParameter)
        Get
            Return colParameters
        End Get
    End Property

    Private Function FindParameter(ByVal strName As String) As SOLVERELParameter
        Return colParameters.Find(Function(objP) String.Equals(objP.GetName, strName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Een naam die er al is krijgt de nieuwe waarde.
    ''' </summary>
    Public Sub AddParameter(ByVal strName As String, ByVal strValue As String, Optional ByVal strType As String = "String")
        Dim objParameter As SOLVERELParameter = FindParameter(strName)
        If objParameter Is Nothing Then
            colParameters.Add(New SOLVERELParameter(strName, strValue, strType))
        Else
            objParameter.SetValue(strValue)
        End If
    End Sub

    Public Function FindKey(ByVal strName As String) As Boolean
        Return FindParameter(strName) IsNot Nothing
    End Function

    ''' <summary>
    ''' Een naam die er niet is geeft "".
    ''' </summary>
    Public Function GetItemValue(ByVal strName As String) As String
        Dim objParameter As SOLVERELParameter = FindParameter(strName)
        If objParameter Is Nothing Then Return ""
        Return objParameter.GetValue
    End Function

    ''' <summary>
    ''' De waarde voor een Web Forms control: "NULL" wordt "".
    ''' </summary>
    Public Function GetItemValue4Control(ByVal strName As String) As String
        Return SOLVERELHelperClass.NullIsEmpty(GetItemValue(strName))
    End Function

    Public Function GetItemName(ByVal i As Integer) As String
        Return colParameters(i - 1).GetName
    End Function

    Public Function GetItemCount() As Integer
        Return colParameters.Count
    End Function

    ''' <summary>
    ''' Vult elke #naam# in de statement met de waarde van die naam.
    ''' </summary>
    Public Function ProcessStatement(ByVal strStatement As String, ByVal blnForUpdate As Boolean) As String
        For Each objParameter As SOLVERELParameter In colParameters
            strStatement = ReplaceText(strStatement, "#" & objParameter.GetName & "#", objParameter.GetValue)
        Next
        Return strStatement
    End Function

    ''' <summary>
    ''' Vervangt strFind zonder onderscheid van hoofdletters.
    ''' </summary>
    Friend Shared Function ReplaceText(ByVal strText As String, ByVal strFind As String, ByVal strNew As String) As String
        Return Regex.Replace(strText, Regex.Escape(strFind), Function(objMatch) strNew, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Maakt de waarden klaar voor een HTML-template: regeleinden worden &lt;br /&gt;.
    ''' </summary>
    Public Sub ProcessHTML()
        For Each objParameter As SOLVERELParameter In colParameters
            objParameter.SetValue(objParameter.GetValue.Replace(vbCrLf, "<br />"))
        Next
    End Sub
End Class

Public Class SOLVERELParameter
    Private strName As String
    Private strValue As String
    Private strType As String

    Public Sub New(ByVal strN As String, ByVal strV As String, ByVal strT As String)
        strName = strN
        strValue = strV
        strType = strT
    End Sub

    Public Function GetName() As String
        Return strName
    End Function

    Public Function GetValue() As String
        Return strValue
    End Function

    Public Sub SetValue(ByVal strV As String)
        strValue = strV
    End Sub
End Class
End Namespace
