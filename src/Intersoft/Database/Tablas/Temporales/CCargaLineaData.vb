Namespace Intersoft.Database.Tablas.Temporales

    ''' <summary>
    ''' Kinds of load note and their one-character code in the load files.
    ''' </summary>
    Public Class CCargaLineaData

        Public Enum eTipoCarga
            c_Carga = 1
            c_Descarga = 2
            c_Inventario = 3
            c_PedidoAlmacen = 4
        End Enum

        ''' <summary>
        ''' "1" load, "2" unload, "3" inventory, "4" warehouse order.
        ''' </summary>
        Public Shared Function TipoNotaCarga(ByVal Tipo As eTipoCarga) As String
            Return CInt(Tipo).ToString
        End Function

    End Class

End Namespace
