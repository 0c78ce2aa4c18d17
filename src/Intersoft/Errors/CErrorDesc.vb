Namespace Intersoft.Errors
    ''' <summary>
    ''' Descripción de un error devuelto por las funciones de la aplicación
    ''' </summary>
    Public Interface IErrorDesc
        ReadOnly Property InnerException() As Exception
    End Interface

    ''' <summary>
    ''' Error de la aplicación: vacío mientras no se publique una excepción o falle una aserción
    ''' </summary>
    Public Class CErrorDesc
        Implements IErrorDesc

        Protected m_Exception As Exception

        Public Sub New()
        End Sub

        Public ReadOnly Property IsError() As Boolean
            Get
                Return Not m_Exception Is Nothing
            End Get
        End Property

        Public ReadOnly Property InnerException() As Exception Implements IErrorDesc.InnerException
            Get
                Return m_Exception
            End Get
        End Property

        ''' <summary>
        ''' Registra la excepción; la información adicional (origen o colección de valores) no se guarda
        ''' </summary>
        Public Sub Publish(ByVal ex As Exception, Optional ByVal Info As Object = Nothing)
            m_Exception = ex
        End Sub

        ''' <summary>
        ''' Registra un error y devuelve True cuando la condición no se cumple
        ''' </summary>
        Public Function NotAssert(ByVal Condicion As Boolean, ByVal Expresion As String, ByVal Origen As String) As Boolean
            If Condicion Then Return False
            Publish(New Exception(Origen & ": " & Expresion), Origen)
            Return True
        End Function

        ''' <summary>
        ''' Muestra el mensaje del error, si lo hay, y devuelve si hay error
        ''' </summary>
        Public Function MsgBoxError() As Boolean
            If IsError Then MsgBox(ToString(), MsgBoxStyle.Exclamation)
            Return IsError
        End Function

        Public Overrides Function ToString() As String
            If m_Exception Is Nothing Then Return ""
            Return m_Exception.Message
        End Function
    End Class
End Namespace
