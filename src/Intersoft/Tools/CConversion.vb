Namespace Intersoft.Tools

    Public Class CConversion

        ''' <summary>
        ''' "S" gives True, anything else ("N") False.
        ''' </summary>
        Public Shared Function FromCharToBool(ByVal Valor As String) As Boolean
            Return Valor IsNot Nothing AndAlso Valor.Trim.ToUpper = "S"
        End Function

    End Class

End Namespace
