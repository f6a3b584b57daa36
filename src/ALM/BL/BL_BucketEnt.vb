Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace ALM.BL
''' <summary>
''' Validation shared by the bucket screens. A failed check returns {"0", the reply XML with one
''' message per fault}; a passed one {"-1", the request XML}.
''' </summary>
Public MustInherit Class BL_BucketEnt
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    Protected ReadOnly strTable, strKeyCol As String
    Protected objTxn As New DAComCon
    Protected objXMLMsg As New clsXMLMessage
    Protected objTTDepr As New StrManip
    Protected objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

    Protected Sub New(ByVal strTableName As String, ByVal strKeyColumn As String)
        strTable = strTableName
        strKeyCol = strKeyColumn
    End Sub

    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
        End Set
    End Property

    ''' <summary>
    ''' The bucket ID must be a number that exists; else V017.
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, XMLSchema)
        Dim strID As String = FnCell(ds.Tables(strTable).Rows(0), strKeyCol)
        If FnNumber(strID, 0) AndAlso objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM " & strTable & " WHERE " & strKeyCol & " = @0", strID).Tables(0).Rows.Count > 0 Then
            Return {"-1", XMLStr}
        End If
        StrErrMsg = FnFault(StrErrMsg, "V017", objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"))
        Return {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)}
    End Function

    Public MustOverride Function FnRecordValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()

    ''' <summary>
    ''' The cell as text; "" when the column is missing or NULL.
    ''' </summary>
    Protected Shared Function FnCell(ByVal dr As DataRow, ByVal strCol As String) As String
        Return If(dr.Table.Columns.Contains(strCol), Convert.ToString(dr(strCol)), "")
    End Function

    Protected Shared Function FnNumber(ByVal strValue As String, ByRef dblValue As Double) As Boolean
        Return Double.TryParse(strValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblValue)
    End Function

    ''' <summary>
    ''' The ID of the row being modified (evOprtnTag MC), whose stored row a check must pass over;
    ''' "" for a new one, whose ID may be a stale proposal that belongs to another bucket.
    ''' </summary>
    Protected Function FnOwnID(ByVal ColnEntVar() As Collection, ByVal dr As DataRow) As String
        Return If(objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "MC", FnCell(dr, strKeyCol), "")
    End Function

    Protected Function FnCaption(ByVal strField As String) As String
        Return clsXMLMessage.FnReadCaption(ScrCaptnSchema, strTable, strField)
    End Function

    ''' <summary>
    ''' Adds one validation message: the text of strMsgID with the parameters filled in.
    ''' </summary>
    Protected Function FnFault(ByVal StrErrMsg As String, ByVal strMsgID As String, ByVal strLang As String, ByVal ParamArray strParams() As String) As String
        Dim strParam As String = String.Join("|", strParams)
        Return objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "VALIDATION", clsXMLMessage.FnAssgnMsgParam(strParam, objTTDepr.FNReadResource(strMsgID, strLang, "MSG")), strParam)
    End Function
End Class
End Namespace
