' Plain stand-in for the host program's format definition: the format's tables, columns and
' relations made from its schema file, and the package that carries the database connection.
Imports System.Xml.Schema
Imports EarthSoft.Common.Data

Namespace EarthSoft.EDP

    Public Class EddFormatDefinition
        Inherits DataSet

        Public package As EddPackage
        Public ReadOnly Schema As XmlSchema
        Public ReadOnly Name As String

        ''' <summary>Builds a table for each element of the schema's root element and a relation, without
        ''' constraints, for each keyref; the compiled schema keeps its includes loaded.</summary>
        Public Sub New(schemaFile As String, Optional package As EddPackage = Nothing)
            Dim schemas As New XmlSchemaSet()
            Schema = schemas.Add(Nothing, IO.Path.GetFullPath(schemaFile))
            schemas.Compile()
            Name = Schema.Id
            DataSetName = Name
            Me.package = If(package, New EddPackage())
            Dim root As XmlSchemaElement = Schema.Elements.Values.OfType(Of XmlSchemaElement)().First()
            For Each tableElement As XmlSchemaElement In Particle(root).Items
                Dim table As New EddTable(tableElement.Name)
                For Each columnElement As XmlSchemaElement In Particle(tableElement).Items
                    table.Columns.Add(New EddColumn(columnElement.Name))
                Next
                Tables.Add(table)
            Next
            For Each keyref As XmlSchemaKeyref In root.Constraints.OfType(Of XmlSchemaKeyref)()
                Dim key = root.Constraints.OfType(Of XmlSchemaIdentityConstraint)().First(Function(k) k.Name = keyref.Refer.Name)
                Relations.Add(New EddRelation(keyref.Name, KeyColumn(key), KeyColumn(keyref)))
            Next
        End Sub

        Private Shared Function Particle(element As XmlSchemaElement) As XmlSchemaGroupBase
            Return CType(CType(element.ElementSchemaType, XmlSchemaComplexType).ContentTypeParticle, XmlSchemaGroupBase)
        End Function

        Private Function KeyColumn(constraint As XmlSchemaIdentityConstraint) As DataColumn
            Dim table As String = constraint.Selector.XPath.Split("/"c, ":"c).Last()
            Return Tables(table).Columns(CType(constraint.Fields(0), XmlSchemaXPath).XPath.Split(":"c).Last())
        End Function

        Public Function GetTable(name As String) As EddTable
            Return CType(Tables(name), EddTable)
        End Function
    End Class

    Public Class EddTable
        Inherits DataTable

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Sub InitializeLoad()
            BeginLoadData()
        End Sub

        Public Sub FinalizeLoad()
            EndLoadData()
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        ''' <summary>The column's lookup values, sorted on the key that FindRows searches; set by the host.</summary>
        Public Lookup As DataView

        Public Sub New(name As String)
            MyBase.New(name, GetType(String))
        End Sub
    End Class

    Public Class EddRelation
        Inherits DataRelation

        Public Sub New(name As String, parent As DataColumn, child As DataColumn)
            MyBase.New(name, parent, child, False)
        End Sub

        Public Function GetParentRow(row As DataRow) As DataRow
            Return row.GetParentRow(Me)
        End Function

        Public Function GetChildRows(row As DataRow) As DataRow()
            Return row.GetChildRows(Me)
        End Function
    End Class

    ''' <summary>The package of an EDD: its database connection and the reference tables the checks read.</summary>
    Public Class EddPackage
        Inherits DataSet

        Public Connection As Connection

        Public Sub New(Optional connection As Connection = Nothing)
            Me.Connection = connection
            If connection Is Nothing Then Return
            For Each table In {"rt_sample_type", "st_config", "dt_action_level_parameter", "rt_unit_conversion_factor"}
                connection.Fill(Me, table, "select * from " & table)
            Next
        End Sub
    End Class

End Namespace

Namespace EarthSoft.EDP.Checks
    ''' <summary>Declared only: the handler declares a field of this type and never uses it.</summary>
    Public Class Result
    End Class
End Namespace
