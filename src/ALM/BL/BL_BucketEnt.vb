Namespace ALM.BL
''' <summary>
''' Validation shared by the bucket screens. A failed check returns {"0", the reply XML with one
''' message per fault}; a passed one {"-1", the request XML}.
''' </summary>
Public MustInherit Class BL_BucketEnt
    Inherits BL_Screen

    Protected ReadOnly strKeyCol As String

    Protected Sub New(ByVal strTableName As String, ByVal strKeyColumn As String)
        MyBase.New(strTableName)
        strKeyCol = strKeyColumn
    End Sub

    ''' <summary>
    ''' The bucket ID must be a number that exists; else V017.
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
        Dim strID As String = FnCell(ds.Tables(strTable).Rows(0), strKeyCol)
        If FnNumber(strID, 0) AndAlso objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM " & strTable & " WHERE " & strKeyCol & " = @0", strID).Tables(0).Rows.Count > 0 Then
            Return {"-1", XMLStr}
        End If
        StrErrMsg = FnFault(StrErrMsg, "V017", objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"))
        Return {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)}
    End Function

    Public MustOverride Function FnRecordValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()

    ''' <summary>
    ''' The ID of the row being modified (evOprtnTag MC), whose stored row a check must pass over;
    ''' "" for a new one, whose ID may be a stale proposal that belongs to another bucket.
    ''' </summary>
    Protected Function FnOwnID(ByVal ColnEntVar() As Collection, ByVal dr As DataRow) As String
        Return If(objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "MC", FnCell(dr, strKeyCol), "")
    End Function
End Class
End Namespace
