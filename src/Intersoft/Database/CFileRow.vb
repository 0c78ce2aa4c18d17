Imports PocketPC.Intersoft.Errors

Namespace Intersoft.Database
    ''' <summary>
    ''' Registro de una tabla de ancho fijo: un valor por columna, con el tipo de la columna
    ''' </summary>
    Public Class CFileRow
        Private m_Valores() As Object
        Private m_Posicion As Integer = -1

        Friend Sub New(ByVal NumColumnas As Integer)
            ReDim m_Valores(NumColumnas - 1)
        End Sub

        Default Public Property Value(ByVal Index As Integer) As Object
            Get
                Return m_Valores(Index)
            End Get
            Set(ByVal Valor As Object)
                m_Valores(Index) = Valor
            End Set
        End Property

        ''' <summary>Número de registro dentro de la tabla</summary>
        Public ReadOnly Property Posicion() As Integer
            Get
                Return m_Posicion
            End Get
        End Property

        Friend Sub SetPosicion(ByVal Posicion As Integer)
            m_Posicion = Posicion
        End Sub
    End Class

    ''' <summary>
    ''' Colección de registros
    ''' </summary>
    Public Class CFileRows
        Inherits CollectionBase

        Public ReadOnly Property Item(ByVal Index As Integer) As CFileRow
            Get
                Return CType(List(Index), CFileRow)
            End Get
        End Property

        Public Function Agregar(ByVal dr As CFileRow) As IErrorDesc
            Dim Err As New CErrorDesc

            Try
                List.Add(dr)
            Catch ex As Exception
                Err.Publish(ex, "CFileRows::Agregar")
            End Try

            Return Err
        End Function
    End Class
End Namespace
