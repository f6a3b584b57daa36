Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace ALM.DAL
''' <summary>
''' Row writes shared by the screens' DAL classes: a DataRow goes to a table with the columns that
''' it carries a value for and that the table has.
''' </summary>
Friend Class DAL_Rows
    Private objTxn As New DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip

    Public Function FnTableCols(ByVal strUnqID As String, ByVal strTable As String) As List(Of String)
        Return objTxn.FuncExecQuery(strUnqID, "SELECT name FROM pragma_table_info(@0)", strTable).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToList()
    End Function

    ''' <summary>
    ''' The table's columns that the row carries a value for.
    ''' </summary>
    Public Function FnCarriedCols(ByVal strUnqID As String, ByVal strTable As String, ByVal dr As DataRow) As List(Of String)
        Return FnTableCols(strUnqID, strTable).Where(Function(c) dr.Table.Columns.Contains(c) AndAlso Not IsDBNull(dr(c))).ToList()
    End Function

    Public Sub FnInsertRow(ByVal strUnqID As String, ByVal strTable As String, ByVal dr As DataRow)
        Dim lstCols As List(Of String) = FnCarriedCols(strUnqID, strTable, dr)
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & strTable & " (" & String.Join(", ", lstCols) & ") VALUES (" &
                                String.Join(", ", lstCols.Select(Function(c, i) "@" & i)) & ")", lstCols.Select(Function(c) dr(c)).ToArray())
    End Sub

    ''' <summary>
    ''' Writes the carried columns other than the key columns to the row that the key columns'
    ''' values pick.
    ''' </summary>
    Public Sub FnUpdateRow(ByVal strUnqID As String, ByVal strTable As String, ByVal dr As DataRow, ByVal ParamArray strKeyCols() As String)
        Dim lstCols As List(Of String) = FnCarriedCols(strUnqID, strTable, dr)
        lstCols.RemoveAll(Function(c) strKeyCols.Contains(c, StringComparer.OrdinalIgnoreCase))
        If lstCols.Count = 0 Then Return
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & strTable & " SET " & String.Join(", ", lstCols.Select(Function(c, i) c & " = @" & (i + strKeyCols.Length))) &
                                " WHERE " & FnWhere(strKeyCols), strKeyCols.Select(Function(c) dr(c)).Concat(lstCols.Select(Function(c) dr(c))).ToArray())
    End Sub

    ''' <summary>
    ''' Fills the table's columns that the grid rows do not carry from the parent row.
    ''' </summary>
    Public Sub FnInheritCols(ByVal strUnqID As String, ByVal strTable As String, ByVal dtGrid As DataTable, ByVal drParent As DataRow)
        For Each strCol In FnCarriedCols(strUnqID, strTable, drParent)
            If Not dtGrid.Columns.Contains(strCol) Then dtGrid.Columns.Add(strCol)
            For Each drGrid As DataRow In dtGrid.Rows
                If IsDBNull(drGrid(strCol)) Then drGrid(strCol) = drParent(strCol)
            Next
        Next
    End Sub

    ''' <summary>
    ''' "c1 = @0 AND c2 = @1 ..." for the key columns.
    ''' </summary>
    Public Shared Function FnWhere(ByVal strKeyCols() As String) As String
        Return String.Join(" AND ", strKeyCols.Select(Function(c, i) c & " = @" & i))
    End Function

    ''' <summary>
    ''' {status, the message XML with the text of strMsgID appended}.
    ''' </summary>
    Public Function FnResult(ByVal strStatus As String, ByVal StrErrMsg As String, ByVal strMsgID As String, ByVal strLang As String, Optional ByVal strParam As String = "") As String()
        Dim strText As String = clsXMLMessage.FnAssgnMsgParam(strParam, objTTDepr.FNReadResource(strMsgID, strLang, "MSG"))
        Return {strStatus, objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, If(strStatus = "-1", "PROCESS", "Error"), strText, strParam)}
    End Function
End Class
End Namespace
