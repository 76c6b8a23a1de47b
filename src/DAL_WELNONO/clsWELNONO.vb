Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN

''' <summary>The product's general data module: the database setting, list items and the record state of a screen.</summary>
Public Class clsWELNONO
    Private objTxn As New DAComCon
    Private colLists As Dictionary(Of String, String)

    Public Function GetCnStr() As String
        Return New CBS_Config().GetCnStr()
    End Function

    ''' <summary>Reads the list definitions (Data/ListItems.xml: a purpose and its SQL) for FnRtnListItem.</summary>
    Public Function FuncInitComp() As Boolean
        colLists = XElement.Load(Path.Combine(AppContext.BaseDirectory, "Data", "ListItems.xml")).Elements("LIST").ToDictionary(Function(e) e.Attribute("PURPOSE").Value, Function(e) e.Value)
        Return True
    End Function

    ''' <summary>
    ''' The list for strPurpose as a table of that name; colParams names the SQL's parameters and
    ''' colValues gives their values in the same order. Runs on the key's connection where one is
    ''' open, else on its own.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strKey As String, ByVal strPurpose As String, ByVal colValues As Collection, ByVal colParams As Collection) As DataSet
        If colLists Is Nothing Then FuncInitComp()
        Dim lstParam As New List(Of Object)
        If colParams IsNot Nothing Then
            For i As Integer = 1 To colParams.Count
                lstParam.Add(colParams(i))
                lstParam.Add(colValues(i))
            Next
        End If
        Dim blnOwn As Boolean = objTxn.FuncCreateConnection(strKey, GetCnStr())
        Try
            Dim ds As New DataSet("LIST")
            ds.Tables.Add(objTxn.FuncGetTable(strKey, strPurpose, colLists(strPurpose), lstParam.ToArray()))
            Return ds
        Finally
            If blnOwn Then objTxn.FuncCloseConnection(strKey)
        End Try
    End Function

    ''' <summary>
    ''' Puts the record's state into the entity values for the status bar: evRecApproved ("Y" the
    ''' approved record is shown, "N" its pending copy), evRecDeleted, and evRecModifiedStatus,
    ''' evModifiedBy and evModifiedDate from the pending entry for the menu and key, if any.
    ''' </summary>
    Public Function FnReturnRecStatusEnt(ByVal strKey As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByRef Coln() As Collection, ByVal strOprtn As String, ByVal strBrID As String, ByVal strShown As String, ByVal strDeleted As String) As Boolean
        Dim objGen As New clsWELNONOGEN
        Dim strPending() As String = New TTUnAuthorized().FnFetchFrmUnAuth(strKey, strMnuID, strScrMVal, strBrID)
        Dim strBy As String = "", strDt As String = ""
        If strPending(0) = "1" Then
            Dim dt As DataTable = New StrManip().FnXMLToDS(strPending(1), "").Tables(0)
            strBy = dt.Rows(0)("MkrID")
            strDt = dt.Rows(0)("MkrDt")
        End If
        objGen.FnChngEntColValues(Coln, "evRecApproved", strShown)
        objGen.FnChngEntColValues(Coln, "evRecDeleted", strDeleted)
        objGen.FnChngEntColValues(Coln, "evRecModifiedStatus", If(strPending(0) = "0", "N", "Y"))
        objGen.FnChngEntColValues(Coln, "evModifiedBy", strBy)
        objGen.FnChngEntColValues(Coln, "evModifiedDate", strDt)
        Return True
    End Function
End Class
