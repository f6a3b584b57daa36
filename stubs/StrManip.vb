' Stand-in for the framework's developer helpers (the maker's framework is not to be had):
' DataSet to XML and back, and message texts read from the resource files that ship with src/.
'
' DataSet XML here is plain elements: the root element is the DataSet, each child a row of the
' table it is named after, each cell a child element (or, in attribute format, an attribute).
' A DBNull cell writes nothing, so after a round trip its column is gone. An empty element stands
' for a table with no rows.
Namespace WELNONOFRW.FRW.TTDeveloper
Public Class StrManip
    Public Function FnDSToXML(ByVal ds As DataSet) As String
        Return FnDSToElement(ds, False).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' Grid XML: each column of a row as an attribute. FnXMLToDS reads it back.
    ''' </summary>
    Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
        Return FnDSToElement(ds, True).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' Reads element or attribute XML; empty text gives an empty DataSet. A non-empty schema (an
    ''' XSD of the DataSet) is read first, and then tables and columns it lacks are left out.
    ''' </summary>
    Public Function FnXMLToDS(ByVal strXML As String, Optional ByVal strSchema As String = "") As DataSet
        Return FnElementToDS(If(String.IsNullOrWhiteSpace(strXML), Nothing, XElement.Parse(strXML)), strSchema)
    End Function

    ''' <summary>
    ''' The text of a message (strType "MSG") from Resources/MSG.(language).xml beside the program,
    ''' falling back to en-US, then to the id itself.
    ''' </summary>
    Public Function FNReadResource(ByVal strID As String, ByVal strLang As String, ByVal strType As String) As String
        For Each strFileLang In {strLang, "en-US"}
            Dim strFile As String = IO.Path.Combine(AppContext.BaseDirectory, "Resources", strType & "." & strFileLang & ".xml")
            If IO.File.Exists(strFile) Then
                Dim msg = XElement.Load(strFile).Elements().FirstOrDefault(Function(m) CStr(m.Attribute("ID")) = strID)
                If msg IsNot Nothing Then Return msg.Value
            End If
        Next
        Return "" & strID
    End Function

    Friend Shared Function FnDSToElement(ByVal ds As DataSet, ByVal blnAttr As Boolean) As XElement
        Dim root As New XElement(ds.DataSetName)
        For Each dt As DataTable In ds.Tables
            If dt.Rows.Count = 0 Then root.Add(New XElement(dt.TableName))
            For Each dr As DataRow In dt.Rows
                Dim row As New XElement(dt.TableName)
                For Each dc As DataColumn In dt.Columns
                    If IsDBNull(dr(dc)) Then Continue For
                    Dim strVal As String = Convert.ToString(dr(dc), Globalization.CultureInfo.InvariantCulture)
                    row.Add(If(blnAttr, CObj(New XAttribute(dc.ColumnName, strVal)), New XElement(dc.ColumnName, strVal)))
                Next
                root.Add(row)
            Next
        Next
        Return root
    End Function

    Friend Shared Function FnElementToDS(ByVal root As XElement, ByVal strSchema As String) As DataSet
        Dim ds As New DataSet
        If Not String.IsNullOrEmpty(strSchema) Then ds.ReadXmlSchema(New IO.StringReader(strSchema))
        Dim blnFixed As Boolean = ds.Tables.Count > 0
        If root Is Nothing Then Return ds
        ds.DataSetName = root.Name.LocalName
        For Each rowEl In root.Elements()
            Dim dt As DataTable = ds.Tables(rowEl.Name.LocalName)
            If dt Is Nothing Then
                If blnFixed Then Continue For
                dt = ds.Tables.Add(rowEl.Name.LocalName)
            End If
            Dim cells = rowEl.Attributes().Where(Function(a) Not a.IsNamespaceDeclaration).Select(Function(a) (a.Name.LocalName, a.Value)).
                Concat(rowEl.Elements().Select(Function(c) (c.Name.LocalName, If(c.HasElements, String.Concat(c.Nodes()), c.Value)))).ToList()
            If cells.Count = 0 Then Continue For
            Dim dr As DataRow = dt.NewRow()
            For Each cell In cells
                If Not dt.Columns.Contains(cell.Item1) Then
                    If blnFixed Then Continue For
                    dt.Columns.Add(cell.Item1, GetType(String))
                End If
                Dim dc As DataColumn = dt.Columns(cell.Item1)
                dr(dc) = If(cell.Item2 = "" AndAlso dc.DataType IsNot GetType(String), DBNull.Value, CObj(cell.Item2))
            Next
            dt.Rows.Add(dr)
        Next
        Return ds
    End Function
End Class
End Namespace
