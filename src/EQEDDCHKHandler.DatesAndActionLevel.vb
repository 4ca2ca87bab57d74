Imports EarthSoft.EDP

Partial Public Class EQEDDCHKHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Returns the sample receipt date combined with the sample receipt time.
    ''' </summary>
    ''' <param name="eddRow">EDD data row</param>
    Public Function GetSamplingReceiptDate(eddRow As DataRow) As DateTime
        Dim receiptDate As Date = CDate(eddRow("sample_receipt_date"))
        Dim receiptTime As Object = eddRow("sample_receipt_time")
        ' The date is written as yyyy-MM-dd so the date part parses the same in any culture. A
        ' null time adds nothing, which gives midnight.
        Dim receiptText = String.Format("{0} {1}", receiptDate.ToString("yyyy-MM-dd"), receiptTime)
        ' Throws FormatException if the time text cannot be parsed.
        Return DateTime.Parse(receiptText)
    End Function

    ''' <summary>
    ''' Returns the sample date, time of day included.
    ''' </summary>
    ''' <param name="eddRow">EDD data row</param>
    Public Function GetSampleDate(eddRow As DataRow) As DateTime
        Return CDate(eddRow("sample_date"))
    End Function

End Class


Partial Public Class EQEDDCHKHandler
    ''' <summary>
    ''' Code is fixed at construction. Location stays Nothing unless it is given or set later.
    ''' </summary>
    Private Class ActionLevel

        Private m_code As String
        Private m_location As String

        Public Sub New(code As String)
            m_code = code
        End Sub

        Public Sub New(code As String, location As String)
            m_code = code
            m_location = location
        End Sub

        Public ReadOnly Property Code As String
            Get
                Return m_code
            End Get
        End Property

        Public Property Location As String
            Get
                Return m_location
            End Get
            Set(value As String)
                m_location = value
            End Set
        End Property

    End Class
    'END ActionLevel
End Class
'END EQEDDCHKHandler
