Imports Microsoft.Data.Sqlite

' Every test points the program at a database of its own through WELNONO_CNSTR, a process-wide
' setting, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh database made from the shipped schema files, and the request and reply XML of the screens.
''' </summary>
Public Module TestDb
    Public Const Maker As String = "MAKER"
    Public Const Checker As String = "CHECKER"

    Public Sub FnFreshDatabase()
        Environment.SetEnvironmentVariable("WELNONO_CNSTR", "Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), "welnono-" & Guid.NewGuid().ToString("N") & ".db"))
        Host.Program.FnCreateDatabase()
    End Sub

    Public Function FnQuery(ByVal strSQL As String, ByVal ParamArray Values() As Object) As List(Of Object())
        Using cn As New SqliteConnection(Environment.GetEnvironmentVariable("WELNONO_CNSTR")), cmd As SqliteCommand = cn.CreateCommand()
            cn.Open()
            cmd.CommandText = strSQL
            For i = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@" & i, Values(i))
            Next
            Dim lstRows As New List(Of Object())
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim arrRow(rd.FieldCount - 1) As Object
                    rd.GetValues(arrRow)
                    lstRows.Add(arrRow)
                End While
            End Using
            Return lstRows
        End Using
    End Function

    ''' <summary>
    ''' The first cell of the first row, as text ("" for none or NULL).
    ''' </summary>
    Public Function FnScalar(ByVal strSQL As String, ByVal ParamArray Values() As Object) As String
        Return Convert.ToString(FnQuery(strSQL, Values).FirstOrDefault()?.FirstOrDefault())
    End Function

    ''' <summary>
    ''' Makes the menu need intCount approvals from a checker.
    ''' </summary>
    Public Sub FnNeedChecker(ByVal strMnuID As String, Optional ByVal intCount As Integer = 1)
        FnQuery("INSERT OR REPLACE INTO FRW_tMnuApprv (MnuID, ApprvReqd) VALUES (@0, @1)", strMnuID, intCount)
    End Sub

    ''' <summary>
    ''' A request: entity values, then the screen's tables given as XML.
    ''' </summary>
    Public Function FnRequest(ByVal strMnuID As String, ByVal strTag As String, ByVal strUser As String, ByVal strTables As String, Optional ByVal strBrID As String = "BR01") As String
        Return "<WELNONOMSG><ENTITY><evUsrId>" & strUser & "</evUsrId><evMnuId>" & strMnuID & "</evMnuId><evOprtnTag>" & strTag &
            "</evOprtnTag><evDateTime>2026-12-15 10:00:00</evDateTime><evLogDt>2026-12-15</evLogDt><evBusnsDt>2026-12-15</evBusnsDt><evBrID>" & strBrID &
            "</evBrID><evUsrBrwLang>en-US</evUsrBrwLang></ENTITY><DETAIL>" & strTables & "</DETAIL></WELNONOMSG>"
    End Function

    ''' <summary>
    ''' The reply as the next request: same screen, another operation tag and user.
    ''' </summary>
    Public Function FnNext(ByVal strReply As String, ByVal strTag As String, Optional ByVal strUser As String = Maker) As String
        Dim root As XElement = XElement.Parse(strReply)
        root.Element("ENTITY").SetElementValue("evOprtnTag", strTag)
        root.Element("ENTITY").SetElementValue("evUsrId", strUser)
        root.Element("MESSAGES")?.Remove()
        Return root.ToString()
    End Function

    ''' <summary>
    ''' A cell of the reply's screen table (first row), Nothing when absent.
    ''' </summary>
    Public Function FnCell(ByVal strReply As String, ByVal strTable As String, ByVal strCol As String) As String
        Return XElement.Parse(strReply).Elements().First(Function(e) e.Name <> "ENTITY" AndAlso e.Name <> "MESSAGES").Element(strTable)?.Element(strCol)?.Value
    End Function

    Public Function FnSetCell(ByVal strXML As String, ByVal strTable As String, ByVal strCol As String, ByVal strValue As String) As String
        Dim root As XElement = XElement.Parse(strXML)
        root.Elements().First(Function(e) e.Name <> "ENTITY" AndAlso e.Name <> "MESSAGES").Element(strTable).SetElementValue(strCol, strValue)
        Return root.ToString()
    End Function

    Public Function FnEntity(ByVal strReply As String, ByVal strName As String) As String
        Return XElement.Parse(strReply).Element("ENTITY").Element(strName)?.Value
    End Function

    Public Function FnMsgIDs(ByVal strReply As String) As String()
        Return XElement.Parse(strReply).Descendants("MSG").Select(Function(m) m.Attribute("ID").Value).ToArray()
    End Function
End Module
