' Stand-in for the framework's configuration class (the maker's framework is not to be had).
' The original read the SQL Server connection string from its configuration; here it is the
' SQLite connection string from the environment variable WELNONO_CNSTR, else the database file
' welnono.db in the current folder.
Namespace WELNONOFRW.FRW.CBS_Config
Public Class CBS_Config
    Public Function GetCnStr() As String
        Dim strConn As String = Environment.GetEnvironmentVariable("WELNONO_CNSTR")
        If String.IsNullOrEmpty(strConn) Then strConn = "Data Source=" & IO.Path.Combine(Environment.CurrentDirectory, "welnono.db")
        Return strConn
    End Function
End Class
End Namespace
