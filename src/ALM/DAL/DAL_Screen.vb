Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace ALM.DAL
''' <summary>
''' What the DAL classes of the grid screens share. They read a message without ScrXmlSchema, since
''' the flag and audit columns that the OM adds are not part of the screen's schema.
''' </summary>
Public MustInherit Class DAL_Screen
    Private _ScrXmlSchema As String
    Protected objTxn As New DAComCon
    Protected objXMLMsg As New clsXMLMessage
    Protected objTTDepr As New StrManip
    Protected objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private Protected objRows As New DAL_Rows

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
End Class
End Namespace
