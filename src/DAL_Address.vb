Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace BL_Address
''' <summary>
''' Addresses stored per entity type and id in GEN_tAddress.
''' </summary>
Public Class DAL_Address
    Private objTxn As New DAComCon
    Private objTTDepr As New StrManip

    ''' <summary>
    ''' "-1" with the address rows of the entity, "0" when none. strAddrType, when given, keeps
    ''' only addresses of that type.
    ''' </summary>
    Public Function FuncFetchAddDetail_H(ByVal strUnqID As String, ByVal strEntityID As String, ByVal strEntityType As String, ByVal strAddrType As String) As String()
        Dim ds As DataSet = objTxn.FuncExecQuery(strUnqID, "SELECT AddrType, AddrLine1, AddrLine2, City, Country FROM GEN_tAddress " &
                                                 "WHERE EntityType = @0 AND EntityID = @1 AND (@2 = '' OR AddrType = @2)", strEntityType, strEntityID, "" & strAddrType)
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(ds)}
    End Function
End Class
End Namespace
