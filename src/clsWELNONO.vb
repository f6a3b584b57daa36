Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace DAL_WELNONO
''' <summary>
''' Data shared by every screen: list items and the record status shown with a record.
''' </summary>
Public Class clsWELNONO
    Private objTxn As New DAComCon
    Private objBConfg As New CBS_Config
    Private objTTDepr As New StrManip
    Private objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Private objUnAuth As New TTUnAuthorized

    ''' <summary>
    ''' Nothing to prepare: the list lookup opens its own connection.
    ''' </summary>
    Public Sub FuncInitComp()
    End Sub

    ''' <summary>
    ''' The list items (Value, Text) stored for the purpose in GEN_tListItem, in table ListItem.
    ''' No caller opens a connection for it, so it opens and closes its own under the key. The two
    ''' collections come in empty and no caller reads them back.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, ByVal colKey As Collection, ByVal colDesc As Collection) As DataSet
        objTxn.FuncCreateConnection(strUnqID, objBConfg.GetCnStr)
        Try
            Dim ds As DataSet = objTxn.FuncExecQuery(strUnqID, "SELECT ItemValue AS Value, ItemText AS Text FROM GEN_tListItem WHERE Purpose = @0 ORDER BY rowid", strPurpose)
            ds.Tables(0).TableName = "ListItem"
            Return ds
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Puts the record's status text, in the user's language, into the entity value evRecStatus:
    ''' awaiting approval (S002) while the approval queue holds a change of the record in the
    ''' branch, else from the flags: sent to edit (S003), approved (S001) or awaiting approval
    ''' (S002). Runs on the connection that the caller opened under its key.
    ''' </summary>
    Public Sub FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByRef colnEntVar() As Collection, ByVal strOprtn As String, ByVal strBrID As String, ByVal strApprove As String, ByVal strSendToEdit As String)
        Dim strID As String = If(objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strBrID)(0) = "-1", "S002",
                                 If(strSendToEdit = "Y", "S003", If(strApprove = "Y", "S001", "S002")))
        objBSyGen.FnChngEntColValues(colnEntVar, "evRecStatus", objTTDepr.FNReadResource(strID, strLang, "MSG"))
    End Sub
End Class
End Namespace
