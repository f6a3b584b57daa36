Namespace ALM.DAL
''' <summary>
''' Time buckets: ALM_tTimeBktEnt and its history table ALM_tTimeBktEntHist.
''' </summary>
Public Class DAL_TimeBucketEnt
    Inherits DAL_BucketEnt

    Public Sub New()
        MyBase.New("ALM_tTimeBktEnt", "TimeBktID", "TimeBktID, Purpose, LowerLmtYrs, LowerLmtMns, LowerLmtDays, UpperLmtYrs, UpperLmtMns, UpperLmtDays, Description")
    End Sub
End Class
End Namespace
