' The example program: it plays the host's part and no more. It makes the format definition from
' EQEDDCHK.xsd, the package with its connection and the handler, opens an EDD file, prints every
' error and then takes commands from standard input.

''' <summary>One EDD in the host: the format, its package, the handler and its errors.</summary>
Public Class EddSession
    Inherits MarshalByRefObject

    Public ReadOnly Efd As EddFormatDefinition
    Public ReadOnly Package As EddPackage
    Public ReadOnly Handler As New EQEDDCHKHandler()
    Public ReadOnly Err As New EddError()
    Private ReadOnly host As New GridHost()

    Public Sub New(connection As Connection)
        Package = New EddPackage(connection)
        Efd = New EddFormatDefinition(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EQEDDCHK.xsd"), Package)
        Handler.Err = Err
        Handler.AddDataHandlers(Efd)
    End Sub

    ''' <summary>A text file's table is TABLE, or else the file's name before its first dot.</summary>
    Public Function Open(file As String, Optional table As String = Nothing) As Boolean
        Return Handler.Open(file, Efd, If(table, IO.Path.GetFileName(file).Split("."c)(0)))
    End Function

    ''' <summary>A grid edit of one cell (empty text is DBNull), then the handler's refresh; then the rows it changed.</summary>
    Public Function SetCell(table As String, row As Integer, column As String, value As String) As String
        Dim cell As New GridCell(New GridRow(Efd.Tables(table).Rows(row)), column)
        Efd.AcceptChanges()
        cell.Value = If(String.IsNullOrEmpty(value), DBNull.Value, CObj(value))
        Handler.Grid_AfterCellUpdate(host, New CellEventArgs(cell), host)
        Return Changes(Efd)
    End Function

    ''' <summary>The cell button of a Files_v1 row: the handler's open-file dialog; then the row it filled.</summary>
    Public Function Attach(row As Integer) As String
        Dim cell As New GridCell(New GridRow(Efd.Tables("Files_v1").Rows(row)), "file_name")
        Efd.AcceptChanges()
        Handler.Grid_ClickCellButton(host, New CellEventArgs(cell), host)
        Return Changes(Efd)
    End Function

    ''' <summary>The pre-sampling EDD's name, then the rows it added.</summary>
    Public Function Presample(task As String, fieldOrLab As String) As String
        Efd.AcceptChanges()
        Return Handler.PopulatePreSamplingEdd(Efd, Package, task, fieldOrLab) & vbLf & Changes(Efd)
    End Function

    ''' <summary>A commit's call of a handler function by name, with the EDD row and, when a target is named,
    ''' a new row of that database table in a DataSet of the database's tables; then the value and the rows
    ''' the call changed.</summary>
    Public Function CallFunction(name As String, table As String, row As Integer, Optional target As String = Nothing) As String
        Dim eddRow As DataRow = Efd.Tables(table).Rows(row)
        If target Is Nothing Then Return Format(CallByName(Handler, name, CallType.Method, eddRow))
        Dim database As New DataSet()
        Dim tables As New DataSet()
        Package.Connection.Fill(tables, "tables", "select table_name from information_schema.tables where table_schema = 'public'")
        For Each t As DataRow In tables.Tables(0).Rows
            Package.Connection.Fill(database, t(0).ToString(), "select * from " & t(0).ToString())
        Next
        database.AcceptChanges()
        Dim targetRow As DataRow = database.Tables(target).NewRow()
        database.Tables(target).Rows.Add(targetRow)
        Return Format(CallByName(Handler, name, CallType.Method, eddRow, targetRow)) & vbLf & Changes(database)
    End Function

    ''' <summary>Every error as table, row, column, code and the handler's message.</summary>
    Public Function Errors() As String
        Return String.Join(vbLf, Err.Items.Select(Function(i) String.Join(vbTab, i.Row.Table.TableName, i.Row.Table.Rows.IndexOf(i.Row),
            If(i.Column Is Nothing, "-", i.Column.ColumnName), CInt(i.Code), Handler.ErrorMessage(i.Code))))
    End Function

    Private Shared Function Changes(data As DataSet) As String
        Return String.Join(vbLf, data.Tables.Cast(Of DataTable)().SelectMany(Function(t) t.Rows.Cast(Of DataRow)()).Where(
            Function(r) r.RowState <> DataRowState.Unchanged).Select(
            Function(r) r.Table.TableName & ": " & String.Join(", ", r.Table.Columns.Cast(Of DataColumn)().Where(
                Function(c) Not r.IsNull(c)).Select(Function(c) c.ColumnName & "=" & Format(r(c))))))
    End Function

    Private Shared Function Format(value As Object) As String
        Return If(value Is Nothing OrElse IsDBNull(value), "(null)", Convert.ToString(value))
    End Function
End Class

Public Class EddCheck
    ''' <summary>EddCheck [--edge] FILE [TABLE]; --edge runs the same work in an AppDomain named EDGE,
    ''' as the field host does.</summary>
    Public Shared Function Main(args As String()) As Integer
        If args.Length > 0 AndAlso args(0) = "--edge" Then
            Dim edge As AppDomain = AppDomain.CreateDomain("EDGE", Nothing, AppDomain.CurrentDomain.SetupInformation)
            Return edge.ExecuteAssembly(GetType(EddCheck).Assembly.Location, args.Skip(1).ToArray())
        End If
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: EddCheck [--edge] FILE [TABLE]")
            Return 2
        End If
        Dim session As New EddSession(New SqlConnection())
        session.Open(args(0), If(args.Length > 1, args(1), Nothing))
        Console.WriteLine(session.Errors())
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim words() As String = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Try
                Select Case If(words.Length > 0, words(0), "")
                    Case "set"
                        Console.WriteLine(session.SetCell(words(1), CInt(words(2)), words(3), String.Join(" ", words.Skip(4))))
                        Console.WriteLine(session.Errors())
                    Case "on"
                        session.Err.SetStatus(CType(CInt(words(1)), EddErrors), EddError.ErrorStatus.ON)
                        Console.WriteLine(session.Errors())
                    Case "log"
                        session.Handler.WriteToFile(String.Join(" ", words.Skip(1)))
                    Case "attach"
                        Console.WriteLine(session.Attach(CInt(words(1))))
                        Console.WriteLine(session.Errors())
                    Case "presample"
                        Console.WriteLine(session.Presample(words(1), words(2)))
                        Console.WriteLine(session.Errors())
                    Case "call"
                        Console.WriteLine(session.CallFunction(words(1), words(2), CInt(words(3)), words.ElementAtOrDefault(4)))
                    Case Else
                        Console.Error.WriteLine("commands: set TABLE ROW COLUMN [VALUE] | on CODE | log TEXT | attach ROW | presample TASK field|lab | call FUNCTION TABLE ROW [TARGET]")
                End Select
            Catch ex As Exception
                Console.Error.WriteLine(ex.GetBaseException().Message)
            End Try
            line = Console.ReadLine()
        End While
        Return 0
    End Function
End Class
