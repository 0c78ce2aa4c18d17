Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Database.Tablas.Temporales

    ''' <summary>
    ''' The truck's stock, one record per article sorted by code, in the TEMP folder (STK + company
    ''' code + ".TMP"). Record: code 0-17 (18, right, as in the load file), family 18-24 (7, right,
    ''' as in the article file), then 21 quantities of 7 characters from 25: 2-4 units, 5-7 loaded,
    ''' 8-10 sold, 11-22 further movements that the close of day zeroes.
    ''' </summary>
    Public Class CStockData
        Inherits CFileTable

        Public Enum CampoIndex
            c_COD_ARTICULO = 0
            c_COD_FAMILIA = 1
        End Enum

        Protected m_BusquedaCodigo As CBusquedaCampo
        Protected Shared m_ExtensionFichero As String = "TMP"
        Protected Shared m_NombreFichero As String = "STK"

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

        Public ReadOnly Property ObjetoBusquedaDicotomica() As CBusquedaCampo
            Get
                Return m_BusquedaCodigo
            End Get
        End Property

        Public Sub New()
            MyBase.New(CTablasTemporales.Dir, NombreFichero, m_ExtensionFichero, False)
            ReDim m_Columnas(23)
            m_Columnas(0) = New CFileColumn(0, 0, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(1) = New CFileColumn(1, 18, 7, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            For i As Integer = 2 To 22
                m_Columnas(i) = New CFileColumn(i, 25 + (i - 2) * 7, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            Next
            Me.TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = New CClusteredIndex(Me)
            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_COD_ARTICULO))
        End Sub

        ''' <summary>
        ''' Finds an article's row by binary search; dr is Nothing when it has none. With
        ''' bAbrirFichero False the caller must have the file open.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef dr As CFileRow, _
                                        Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
            Dim Err As New CErrorDesc
            Try
                If bAbrirFichero Then
                    Err = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                    If Err.IsError Then Return Err
                End If
                m_BusquedaCodigo.Valor = Codigo
                Err = BusquedaDicotomica(m_BusquedaCodigo, dr)
            Catch ex As Exception
                Err.Publish(ex, "CStockData::BuscarPorCodigo('" & Codigo & "')")
            Finally
                If bAbrirFichero Then Me.CerrarFichero()
            End Try
            Return Err
        End Function

    End Class

End Namespace
