Namespace WELNONOGEN
''' <summary>
''' Reads and sets the entity values of a screen message. The message class hands them over as one
''' Collection per value, with the items "Name" and "Value"; names match without regard to case.
''' </summary>
Public Class clsWELNONOGEN
    ''' <summary>
    ''' The entity value, "" when absent.
    ''' </summary>
    Public Function FnRtnEntColValue(ByVal colnEntVar() As Collection, ByVal strName As String) As String
        Dim colEnt As Collection = FnFindEnt(colnEntVar, strName)
        Return If(colEnt Is Nothing, "", CStr(colEnt("Value")))
    End Function

    ''' <summary>
    ''' Sets the entity value, adding it when absent. A DBNull value is stored as "".
    ''' </summary>
    Public Sub FnChngEntColValues(ByRef colnEntVar() As Collection, ByVal strName As String, ByVal objValue As Object)
        Dim colEnt As Collection = FnFindEnt(colnEntVar, strName)
        If colEnt Is Nothing Then
            colEnt = New Collection
            colEnt.Add(strName, "Name")
            colnEntVar = If(colnEntVar, {}).Append(colEnt).ToArray()
        Else
            colEnt.Remove("Value")
        End If
        colEnt.Add(Convert.ToString(objValue), "Value")
    End Sub

    Private Function FnFindEnt(ByVal colnEntVar() As Collection, ByVal strName As String) As Collection
        Return If(colnEntVar, {}).FirstOrDefault(Function(c) String.Equals(CStr(c("Name")), strName, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
End Namespace
