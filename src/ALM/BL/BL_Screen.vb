Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace ALM.BL
''' <summary>
''' What the screens' validation classes share: the screen's schema and captions, and the messages
''' of the faults found.
''' </summary>
Public MustInherit Class BL_Screen
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    ''' <summary>
    ''' The screen's first table, whose fields the captions name.
    ''' </summary>
    Protected ReadOnly strTable As String
    Protected objTxn As New DAComCon
    Protected objXMLMsg As New clsXMLMessage
    Protected objTTDepr As New StrManip
    Protected objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

    Protected Sub New(ByVal strTableName As String)
        strTable = strTableName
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
    ''' The cell as text; "" when the column is missing or NULL.
    ''' </summary>
    Protected Shared Function FnCell(ByVal dr As DataRow, ByVal strCol As String) As String
        Return If(dr.Table.Columns.Contains(strCol), Convert.ToString(dr(strCol)), "")
    End Function

    Protected Shared Function FnNumber(ByVal strValue As String, ByRef dblValue As Double) As Boolean
        Return Double.TryParse(strValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblValue)
    End Function

    ''' <summary>
    ''' The caption of a field of the screen's first table, or of the table named.
    ''' </summary>
    Protected Function FnCaption(ByVal strField As String, Optional ByVal strTableName As String = Nothing) As String
        Return clsXMLMessage.FnReadCaption(ScrCaptnSchema, If(strTableName, strTable), strField)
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
