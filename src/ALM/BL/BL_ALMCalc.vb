Namespace ALM.BL
''' <summary>
''' Validation of the ALM calculation screen (TBLCONTROL: BrID, AsOnDt, Type).
''' </summary>
Public Class BL_ALMCalc
    Inherits BL_Screen

    Public Sub New()
        MyBase.New("TBLCONTROL")
    End Sub

    ''' <summary>
    ''' BrID given and in the branch master, AsOnDt a date; else {"0", the reply XML with one
    ''' message per fault}. {"-1", the request XML} when valid. Type is the OM's to check.
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim strMsgsIn As String = StrErrMsg
        Dim dr As DataRow = ds.Tables(strTable).Rows(0)
        Dim strBrID As String = FnCell(dr, "BrID")
        If strBrID = "" Then
            StrErrMsg = FnFault(StrErrMsg, "V101", strLang, FnCaption("BrID"))
        ElseIf objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM GEN_tBrMst WHERE BrID = @0", strBrID).Tables(0).Rows.Count = 0 Then
            StrErrMsg = FnFault(StrErrMsg, "V110", strLang, FnCaption("BrID"), strBrID)
        End If
        If Not Date.TryParse(FnCell(dr, "AsOnDt"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing) Then
            StrErrMsg = FnFault(StrErrMsg, "V114", strLang, FnCaption("AsOnDt"))
        End If
        If StrErrMsg <> strMsgsIn Then Return {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)}
        Return {"-1", XMLStr}
    End Function
End Class
End Namespace
