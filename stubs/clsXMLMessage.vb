' Stand-in for the framework's screen message class (the maker's framework is not to be had).
' A message is one XML document:
'   <WELNONOMSG>
'     <ENTITY><evUsrId>U1</evUsrId><evMnuId>M1</evMnuId>...</ENTITY>
'     <DETAIL>...the screen DataSet, as StrManip writes it...</DETAIL>
'     <MESSAGES><MSG ID="P001" TYPE="PROCESS" PARAM="">text</MSG></MESSAGES>
'   </WELNONOMSG>
' The entity values come out as one Collection per value, holding the items "Name" and "Value".
' The reply of one call parses as the request of the next.
Imports WELNONOFRW.FRW.TTDeveloper

Namespace WELNONOFRW.FRW.TTXMLMessage
Public Class clsXMLMessage
    Private Const EntityTag As String = "ENTITY"
    Private Const MessagesTag As String = "MESSAGES"

    Public Sub FuncGetXMLString(ByVal strXML As String, ByRef colnEntVar() As Collection, ByRef ds As DataSet, ByRef strMsgs As String, Optional ByVal strSchema As String = "")
        Dim root As XElement = XElement.Parse(strXML)
        Dim lstEnt As New List(Of Collection)
        For Each ent In root.Elements(EntityTag).Elements()
            Dim col As New Collection
            col.Add(ent.Name.LocalName, "Name")
            col.Add(ent.Value, "Value")
            lstEnt.Add(col)
        Next
        colnEntVar = lstEnt.ToArray()
        ds = StrManip.FnElementToDS(root.Elements().FirstOrDefault(Function(e) e.Name <> EntityTag AndAlso e.Name <> MessagesTag), strSchema)
        Dim msgs As XElement = root.Element(MessagesTag)
        strMsgs = If(msgs Is Nothing, "", msgs.ToString(SaveOptions.DisableFormatting))
    End Sub

    Public Function FuncSetXMLString(ByVal colnEntVar() As Collection, ByVal ds As DataSet, ByVal strMsgs As String) As String
        Dim ent As New XElement(EntityTag)
        For Each col In If(colnEntVar, {})
            ent.Add(New XElement(CStr(col("Name")), CStr(col("Value"))))
        Next
        Dim root As New XElement("WELNONOMSG", ent)
        If ds IsNot Nothing Then root.Add(StrManip.FnDSToElement(ds, False))
        If Not String.IsNullOrEmpty(strMsgs) Then root.Add(XElement.Parse(strMsgs))
        Return root.ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' Adds one message to the message XML and returns it.
    ''' </summary>
    Public Function FuncAppendMessage(ByVal strMsgs As String, ByVal strID As String, ByVal strType As String, ByVal strText As String, ByVal strParam As String) As String
        Dim msgs As XElement = If(String.IsNullOrEmpty(strMsgs), New XElement(MessagesTag), XElement.Parse(strMsgs))
        msgs.Add(New XElement("MSG", New XAttribute("ID", "" & strID), New XAttribute("TYPE", "" & strType), New XAttribute("PARAM", "" & strParam), "" & strText))
        Return msgs.ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' The caption of a field from the caption XML (a DataSet XML: table element, field element
    ''' holding the caption); the field name when there is none.
    ''' </summary>
    Public Shared Function FnReadCaption(ByVal strCaptionXML As String, ByVal strTable As String, ByVal strField As String) As String
        Dim ds As DataSet = New StrManip().FnXMLToDS(strCaptionXML)
        Dim dt As DataTable = ds.Tables(strTable)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Columns.Contains(strField) Then
            Dim strCaption As String = Convert.ToString(dt.Rows(0)(strField))
            If strCaption <> "" Then Return strCaption
        End If
        Return strField
    End Function

    ''' <summary>
    ''' Fills the placeholders {0}, {1}, ... of the text with the "|"-separated values, in order.
    ''' </summary>
    Public Shared Function FnAssgnMsgParam(ByVal strParams As String, ByVal strText As String) As String
        Dim arrParams() As String = ("" & strParams).Split("|"c)
        For i = 0 To arrParams.Length - 1
            strText = strText.Replace("{" & i & "}", arrParams(i))
        Next
        Return strText
    End Function
End Class
End Namespace
