Imports System.Reflection
Imports Microsoft.Data.Sqlite
Imports WELNONOFRW.FRW.CBS_Config

''' <summary>
''' Console host that does the screen host's part for one call: it creates the named OM class, sets
''' ScrXmlSchema and ScrXmlCaption from the optional files, calls the named entry point with the
''' request XML file and prints element 0 and element 1 of the reply.
''' </summary>
Public Module Program
    Private Const Usage As String = "usage: Host <OM class> <entry point> <request.xml> [purpose | control event] [--schema file.xsd] [--caption file.xml]"

    ''' <summary>
    ''' Returns 2 when there are too few arguments or no class matches, and 0 once the entry point
    ''' has returned.
    ''' </summary>
    Public Function Main(ByVal args() As String) As Integer
        Dim lstArgs As New List(Of String)(args)
        ' The options are taken out before the count check because FnOption removes each flag with
        ' its value. What remains is the class, entry point and request file, then any extras. For
        ' example, "X FnRtnListItem r.xml --schema s.xsd P" leaves X, FnRtnListItem, r.xml and P.
        Dim strSchema As String = FnOption(lstArgs, "--schema"), strCaption As String = FnOption(lstArgs, "--caption")
        If lstArgs.Count < 3 Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        ' Runs on every start, but does nothing once the database file exists.
        FnCreateDatabase()
        ' Matches on either the simple or the full type name; when several types share a simple
        ' name, the first one found is used.
        Dim typOM As Type = Assembly.Load("WELNONO").GetTypes().FirstOrDefault(Function(t) t.Name = lstArgs(0) OrElse t.FullName = lstArgs(0))
        If typOM Is Nothing Then
            Console.Error.WriteLine("No class " & lstArgs(0) & ". " & Usage)
            Return 2
        End If
        Dim objOM As Object = Activator.CreateInstance(typOM)
        If strSchema <> "" Then typOM.GetProperty("ScrXmlSchema").SetValue(objOM, File.ReadAllText(strSchema))
        If strCaption <> "" Then typOM.GetProperty("ScrXmlCaption").SetValue(objOM, File.ReadAllText(strCaption))

        Dim strXML As String = File.ReadAllText(lstArgs(2))
        Dim lstCall As New List(Of Object)
        ' Builds the argument list to match each entry point. FnRtnListItem takes the purpose
        ' before the XML, FnCallFrmUIEvent takes the XML, then the control and the event, and any
        ' other entry point takes only the XML. A missing extra argument is passed as Nothing.
        Select Case lstArgs(1)
            Case "FnRtnListItem"
                lstCall.AddRange({lstArgs.ElementAtOrDefault(3), strXML})
            Case "FnCallFrmUIEvent"
                lstCall.AddRange({strXML, lstArgs.ElementAtOrDefault(3), lstArgs.ElementAtOrDefault(4)})
            Case Else
                lstCall.Add(strXML)
        End Select
        Dim objMethod As MethodInfo = typOM.GetMethod(lstArgs(1))
        ' Each remaining parameter gets its declared default, else the zero value of a value type
        ' (False for a Boolean), else Nothing.
        For Each objParam In objMethod.GetParameters().Skip(lstCall.Count)
            lstCall.Add(If(objParam.HasDefaultValue, objParam.DefaultValue, If(objParam.ParameterType.IsValueType, Activator.CreateInstance(objParam.ParameterType), Nothing)))
        Next
        Dim objReply As Object = objMethod.Invoke(objOM, lstCall.ToArray())
        ' A string-array reply shows only elements 0 and 1; any other reply is printed through its
        ' ToString.
        If TypeOf objReply Is String() Then
            Console.WriteLine(DirectCast(objReply, String())(0))
            Console.WriteLine(DirectCast(objReply, String())(1))
        Else
            Console.WriteLine(objReply)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Creates the database from the schema files that ship with the program, unless its file
    ''' exists already.
    ''' </summary>
    Public Sub FnCreateDatabase()
        Dim strConn As String = New CBS_Config().GetCnStr()
        ' The connection string's DataSource is the file path, so any existing file skips
        ' creation.
        If File.Exists(New SqliteConnectionStringBuilder(strConn).DataSource) Then Return
        Using cn As New SqliteConnection(strConn)
            cn.Open()
            ' framework.sql runs before welnono.sql. Each file is read from the program's base
            ' directory, not the current one, and its whole text runs as one command.
            For Each strFile In {"framework.sql", "welnono.sql"}
                Using cmd As SqliteCommand = cn.CreateCommand()
                    cmd.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, strFile))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Private Function FnOption(ByVal lstArgs As List(Of String), ByVal strName As String) As String
        Dim intAt As Integer = lstArgs.IndexOf(strName)
        ' A missing flag, or a flag that is the last argument, returns "" and leaves the list
        ' unchanged; only the first occurrence is removed.
        If intAt < 0 OrElse intAt + 1 >= lstArgs.Count Then Return ""
        Dim strValue As String = lstArgs(intAt + 1)
        lstArgs.RemoveRange(intAt, 2)
        Return strValue
    End Function
End Module
