' Plain stand-ins for the host program's file loaders. Each fills the format's tables the way a
' user fills cells: NewRow, every cell set by column name (empty text as DBNull), then Rows.Add,
' so that every ColumnChanged and RowChanged check of the handler runs during the load.
Imports ExcelDataReader
Imports EarthSoft.EDP

Namespace EarthSoft.Common.IO

    Friend Module Cells
        Sub AddRow(table As DataTable, names() As String, values() As String)
            Dim row As DataRow = table.NewRow()
            For i = 0 To Math.Min(names.Length, values.Length) - 1
                If table.Columns.Contains(names(i)) Then row(names(i)) = If(values(i) = "", DBNull.Value, CObj(values(i)))
            Next
            table.Rows.Add(row)
        End Sub

        ''' <summary>The table a file or zip entry names: its name before the first dot.</summary>
        Function TableOf(efd As DataSet, name As String) As DataTable
            Return efd.Tables(System.IO.Path.GetFileName(name).Split("."c)(0))
        End Function
    End Module

    Public Class TextFile
        ''' <summary>The first line names the columns; quote is the text qualifier, if any.</summary>
        Public Shared Function LoadFile(filename As String, table As DataTable, Optional separator As Char = ControlChars.Tab, Optional quote As Char = Nothing) As Boolean
            Using reader As New System.IO.StreamReader(filename)
                Return Load(reader, table, separator, quote <> Nothing)
            End Using
        End Function

        Friend Shared Function Load(reader As System.IO.TextReader, table As DataTable, separator As Char, quoted As Boolean) As Boolean
            Using parser As New FileIO.TextFieldParser(reader)
                parser.SetDelimiters(separator)
                parser.HasFieldsEnclosedInQuotes = quoted
                Dim names() As String = parser.ReadFields()
                While Not parser.EndOfData
                    AddRow(table, names, parser.ReadFields())
                End While
            End Using
            Return True
        End Function

        ''' <summary>A .csv is read with a comma and quotes, any other text with tabs.</summary>
        Friend Shared Function Load(reader As System.IO.TextReader, table As DataTable, name As String) As Boolean
            Dim csv As Boolean = name.ToLower().EndsWith(".csv")
            Return Load(reader, table, If(csv, ","c, ControlChars.Tab), csv)
        End Function
    End Class

    Public Class ExcelFile
        ''' <summary>Each sheet named like a table of the format loads into it; its first row names the columns.</summary>
        Public Shared Function LoadWorkbook(filename As String, efd As EddFormatDefinition) As Boolean
            Using stream = System.IO.File.OpenRead(filename), reader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim table As DataTable = efd.Tables(reader.Name)
                    Dim names() As String = Nothing
                    While table IsNot Nothing AndAlso reader.Read()
                        Dim values() As String = Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader.GetValue(i))).ToArray()
                        If names Is Nothing Then names = values Else AddRow(table, names, values)
                    End While
                Loop While reader.NextResult()
            End Using
            Return True
        End Function
    End Class

    Public Class XmlFile
        ''' <summary>A DataSet XML document whose elements are rows of the format's tables.</summary>
        Public Shared Function LoadFile(filename As String, efd As EddFormatDefinition) As Boolean
            Dim document As New DataSet()
            document.ReadXml(filename)
            For Each source As DataTable In document.Tables
                If Not efd.Tables.Contains(source.TableName) Then Continue For
                Dim names() As String = source.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()
                For Each row As DataRow In source.Rows
                    AddRow(efd.Tables(source.TableName), names, row.ItemArray.Select(Function(v) Convert.ToString(v)).ToArray())
                Next
            Next
            Return True
        End Function
    End Class

    Public Class ZipFile
        ''' <summary>Each text entry loads into the table its name names.</summary>
        Public Shared Function LoadFile(filename As String, efd As EddFormatDefinition) As Boolean
            Using archive = System.IO.Compression.ZipFile.OpenRead(filename)
                For Each entry In archive.Entries
                    Dim table As DataTable = TableOf(efd, entry.Name)
                    If table Is Nothing Then Continue For
                    Using reader As New System.IO.StreamReader(entry.Open())
                        TextFile.Load(reader, table, entry.Name)
                    End Using
                Next
            End Using
            Return True
        End Function
    End Class

    Public Class MdbFile
        ''' <summary>Each table of the format that the Access database holds, exported by mdbtools.</summary>
        Public Shared Function LoadDatabase(filename As String, efd As EddFormatDefinition) As Boolean
            For Each name As String In Run("mdb-tables", "-1", filename).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim table As DataTable = efd.Tables(name.Trim())
                If table Is Nothing Then Continue For
                Dim csv As String = Run("mdb-export", "-T", "%Y-%m-%d %H:%M:%S", filename, table.TableName)
                TextFile.Load(New System.IO.StringReader(csv), table, ","c, True)
            Next
            Return True
        End Function

        Private Shared Function Run(program As String, ParamArray arguments() As String) As String
            Dim start As New Diagnostics.ProcessStartInfo(program, String.Join(" ", arguments.Select(Function(a) """" & a & """"))) With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Using process = Diagnostics.Process.Start(start)
                Run = process.StandardOutput.ReadToEnd()
                process.WaitForExit()
                If process.ExitCode <> 0 Then Throw New System.IO.IOException(program & " failed")
            End Using
        End Function
    End Class

End Namespace
