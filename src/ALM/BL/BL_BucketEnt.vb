Namespace ALM.BL
''' <summary>
''' Validation shared by the bucket screens. A failed check returns {"0", the reply XML with one
''' message per fault}; a passed one {"-1", the request XML}.
''' </summary>
Public MustInherit Class BL_BucketEnt
    Inherits BL_Screen

    Protected ReadOnly strKeyCol As String
    Private ReadOnly strLowerExpr, strUpperExpr As String

    ''' <param name="strLowerExpression">SQL of a stored bucket's lower limit, in FnLimits' measure.</param>
    ''' <param name="strUpperExpression">The same for the upper limit.</param>
    Protected Sub New(ByVal strTableName As String, ByVal strKeyColumn As String, ByVal strLowerExpression As String, ByVal strUpperExpression As String)
        MyBase.New(strTableName)
        strKeyCol = strKeyColumn
        strLowerExpr = strLowerExpression
        strUpperExpr = strUpperExpression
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

    ''' <summary>
    ''' Purpose given and the limits valid (FnLimits); the range [lower, upper) overlaps no other
    ''' bucket of the same Purpose. On a modify (evOprtnTag MC) the bucket's own stored row is not
    ''' another one; a new bucket's ID may be a stale proposal that belongs to another bucket.
    ''' </summary>
    Public Function FnRecordValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim strMsgsIn As String = StrErrMsg
        Dim dr As DataRow = ds.Tables(strTable).Rows(0)
        Dim strPurpose As String = FnCell(dr, "Purpose")
        If strPurpose = "" Then StrErrMsg = FnFault(StrErrMsg, "V101", strLang, FnCaption("Purpose"))
        Dim dblLower, dblUpper As Double
        If FnLimits(dr, strLang, StrErrMsg, dblLower, dblUpper) AndAlso strPurpose <> "" Then
            Dim strOwnID As String = If(objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "MC", FnCell(dr, strKeyCol), "")
            Dim dtOverlap As DataTable = objTxn.FuncExecQuery(strUnqID, "SELECT " & strKeyCol & " FROM " & strTable & " WHERE Purpose = @0 AND " & strKeyCol & " <> @1 AND " &
                                                              strLowerExpr & " < @3 AND @2 < " & strUpperExpr, strPurpose, strOwnID, dblLower, dblUpper).Tables(0)
            For Each drOverlap As DataRow In dtOverlap.Rows
                StrErrMsg = FnFault(StrErrMsg, "V104", strLang, CStr(drOverlap(0)))
            Next
        End If
        If StrErrMsg <> strMsgsIn Then Return {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)}
        Return {"-1", XMLStr}
    End Function

    ''' <summary>
    ''' Reads the row's lower and upper limit, adding one message per fault; True when both are
    ''' valid and the lower is below the upper.
    ''' </summary>
    Protected MustOverride Function FnLimits(ByVal dr As DataRow, ByVal strLang As String, ByRef StrErrMsg As String, ByRef dblLower As Double, ByRef dblUpper As Double) As Boolean
End Class
End Namespace
