Imports WELNONO.ALM.OM

''' <summary>
''' The interest-rate bucket screen, through OM_IRBucketEnt.
''' </summary>
Public Class IRBucketTests
    Inherits BucketScreenTests

    ''' <summary>
    ''' These overrides supply this screen's menu ID, table, key column, upper-limit column and
    ''' sequence purpose.
    ''' </summary>
    Protected Overrides ReadOnly Property Mnu As String = "ALMIRBKT"
    Protected Overrides ReadOnly Property Tbl As String = "ALM_tIRBktEnt"
    Protected Overrides ReadOnly Property KeyCol As String = "IRBktID"
    Protected Overrides ReadOnly Property UpperCol As String = "UpperLmtPerc"
    Protected Overrides ReadOnly Property SeqPurpose As String = "IRBKT"

    Protected Overrides Function FnNewOM() As Object
        Return New OM_IRBucketEnt()
    End Function

    ''' <summary>
    ''' Builds one bucket row with an empty Description. The test below shows the description is
    ''' filled in from the limits when the row is saved.
    ''' </summary>
    Protected Overrides Function FnBucket(ByVal strID As String, ByVal strLower As String, ByVal strUpper As String, ByVal strPurpose As String) As String
        Return "<ALM_tIRBktEnt><IRBktID>" & strID & "</IRBktID><Purpose>" & strPurpose & "</Purpose><LowerLmtPerc>" & strLower &
               "</LowerLmtPerc><UpperLmtPerc>" & strUpper & "</UpperLmtPerc><Description/></ALM_tIRBktEnt>"
    End Function

    Protected Overrides Function FnDescription(ByVal strLower As String, ByVal strUpper As String) As String
        ' Expected stored description. For example, "2.5" and "5" give "2.5 - 5 Percent".
        Return strLower & " - " & strUpper & " Percent"
    End Function

    <Fact>
    Public Sub InvalidRecord_GivesOneMessagePerFault_AndWritesNothing()
        ' An empty purpose gives V101, and the limits "abc" and "150" give one V102 each. A lower
        ' limit of 5 above an upper limit of 2.5 gives V103 alone. Only the corrected 2.5 to 5
        ' bucket is stored.
        Dim arrRet As String() = FnSave("NC", Maker, "1", "abc", "150", strPurpose:="")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V101", "V102", "V102"}, FnMsgIDs(arrRet(1)))
        Assert.Equal({"V103"}, FnMsgIDs(FnSave("NC", Maker, "1", "5", "2.5")(1)))
        Assert.Equal("-1", FnSave("NC", Maker, "1", "2.5", "5")(0))
        Assert.Equal("2.5 - 5 Percent", FnStored("1", "Description"))
        Assert.Equal("1", FnScalar("SELECT COUNT(*) FROM ALM_tIRBktEnt"))
    End Sub
End Class
