Namespace ALM.DAL
''' <summary>
''' Interest-rate buckets: ALM_tIRBktEnt and its history table ALM_tIRBktEntHist.
''' </summary>
Public Class DAL_IRBucketEnt
    Inherits DAL_BucketEnt

    Public Sub New()
        MyBase.New("ALM_tIRBktEnt", "IRBktID", "IRBktID, Purpose, LowerLmtPerc, UpperLmtPerc, Description")
    End Sub
End Class
End Namespace
