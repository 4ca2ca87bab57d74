' Plain stand-in for the host program's handler base and its error list: the host loads a format
' handler, assigns Err, calls AddDataHandlers and records the errors that the checks add.

Namespace EarthSoft.EDP

    Public Enum EddErrors
        ERR01 = 1 : ERR02 = 2 : ERR03 = 3 : ERR04 = 4 : ERR05 = 5 : ERR06 = 6 : ERR07 = 7 : ERR08 = 8
        ERR09 = 9 : ERR10 = 10 : ERR11 = 11 : ERR12 = 12 : ERR13 = 13 : ERR14 = 14 : ERR15 = 15
        SAMPLE_50 = 50 : LOCATION_51 = 51 : RESULT_52_ERR = 52 : RESULT_53_ERR = 53 : SAMPLE_54_ERR = 54
        QUALIFIERS_55_ERR = 55 : QUALIFIERS_56_ERR = 56 : QUALIFIERS_57_ERR = 57 : RESULT_58_ERR = 58
        TEST_65_ERR = 65
        SampleCodeMismatch = ERR03
        DataExists = ERR04
        ReportingLimitMissing = ERR05
        InvalidDetectFlag = ERR06
        InvalidLocationCode = ERR08
        ParentSampleMissing = ERR10
        RequiredFieldMissing = ERR11
        InvalidSampleCode = SAMPLE_50
        InvalidSampleDate = LOCATION_51
        ResultValueMissing = RESULT_52_ERR
        ResultValueNotNumeric = RESULT_53_ERR
        InvalidFieldDependency = SAMPLE_54_ERR
        InvalidQualifierList = QUALIFIERS_55_ERR
        FieldMissing = 100
        InvalidFieldValue = 101
    End Enum

    ''' <summary>One recorded error: a row, the column it is on (Nothing for the row) and its code.</summary>
    Public Class EddErrorItem
        Public Row As DataRow
        Public Column As DataColumn
        Public Code As EddErrors
    End Class

    ''' <summary>The current errors of a loaded EDD and the status of each error code.</summary>
    Public Class EddError
        Public Enum ErrorStatus
            [ON]
            OFF
        End Enum

        Private ReadOnly statuses As New Dictionary(Of EddErrors, ErrorStatus)
        Public ReadOnly Items As New List(Of EddErrorItem)

        Public Sub SetStatus(code As EddErrors, status As ErrorStatus)
            statuses(code) = status
        End Sub

        Public Sub Add(row As DataRow, column As DataColumn, code As EddErrors)
            If statuses.ContainsKey(code) AndAlso statuses(code) = ErrorStatus.OFF Then Return
            If Find(row, column, code) Is Nothing Then Items.Add(New EddErrorItem With {.Row = row, .Column = column, .Code = code})
        End Sub

        Public Sub Remove(row As DataRow, column As DataColumn, code As EddErrors)
            Items.Remove(Find(row, column, code))
        End Sub

        Public Function Find(row As DataRow, column As DataColumn, code As EddErrors) As EddErrorItem
            Return Items.FirstOrDefault(Function(i) i.Row Is row AndAlso i.Column Is column AndAlso i.Code = code)
        End Function
    End Class

    Public MustInherit Class EddCustomHandler
        Protected _Err As EddError

        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(value As EddError)
                _Err = value
            End Set
        End Property

        Public Overridable Function ErrorMessage(err As EddErrors) As String
            Return err.ToString()
        End Function

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        Public Overridable Function Open(filename As String, ByRef Efd As EddFormatDefinition, Optional tablename As String = "") As Boolean
            Return False
        End Function

        Public Overridable Function PopulatePreSamplingEdd(Efd As EddFormatDefinition, Pkg As EddPackage, TaskCode As String, FieldOrLab As String) As String
            Return Nothing
        End Function

        Public Overridable Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(sender As Object, e As Object, edp As Object)
        End Sub

        Public Sub AddError(row As DataRow, code As EddErrors)
            _Err.Add(row, Nothing, code)
        End Sub

        Public Sub AddError(row As DataRow, column As DataColumn, code As EddErrors)
            _Err.Add(row, column, code)
        End Sub

        Public Sub RemoveError(row As DataRow, code As EddErrors)
            _Err.Remove(row, Nothing, code)
        End Sub

        Public Sub RemoveError(row As DataRow, column As DataColumn, code As EddErrors)
            _Err.Remove(row, column, code)
        End Sub
    End Class

End Namespace
