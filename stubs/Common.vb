' Plain stand-in for the host program's common helpers that the handler calls.

Namespace EarthSoft.Common

    Public Class Message
        ''' <summary>Shows an exception to the user; here it goes to standard error.</summary>
        Public Shared Sub Show(ex As Exception)
            Console.Error.WriteLine(ex.ToString())
        End Sub
    End Class

End Namespace

Namespace EarthSoft.Common.Utilities

    Public Class [String]
        ''' <summary>The value's text in upper case; DBNull and Nothing give empty text.</summary>
        Public Shared Function ToUpper(value As Object) As System.String
            Return Convert.ToString(value).ToUpper()
        End Function
    End Class

End Namespace
