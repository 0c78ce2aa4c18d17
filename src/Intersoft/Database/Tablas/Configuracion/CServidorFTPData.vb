Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Database.Tablas.Configuracion

    ''' <summary>
    ''' The central's FTP servers, one record per server, sorted by code, in the CONFIG folder
    ''' (SRV + company code + ".CFG"). The rows come in the configuration the central sends.
    ''' Record: code 0-2 (3), name 3-22 (20), host 23-62 (40), port 63-67 (5, right), user 68-87
    ''' (20), password 88-107 (20), mode 108 (1), receive time-out 109-114 (6, right), RAS entry
    ''' 115-144 (30), reserved 145-154, 155-164, 165-174, 175-184 (10 each), remote folder 185-224
    ''' (40).
    ''' </summary>
    Public Class CServidorFTPData
        Inherits CFileTable

        ''' <summary>
        ''' Columns read by name; the others are read by position (see the record above).
        ''' </summary>
        Public Enum eFields
            ServidorFTP = 2
            ConexionRAS = 8
        End Enum

        Protected Shared m_ExtensionFichero As String = "CFG"
        Protected Shared m_NombreFichero As String = "SRV"

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

        Public Sub New()
            MyBase.New(CTablasConfiguracion.Dir, NombreFichero, m_ExtensionFichero, False)
            ReDim m_Columnas(14)
            m_Columnas(0) = New CFileColumn(0, 0, 3, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(1) = New CFileColumn(1, 3, 20, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(2) = New CFileColumn(2, 23, 40, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(3) = New CFileColumn(3, 63, 5, DbType.Int32, True, "21", CFileColumn.eAlineacion.Derecha)
            m_Columnas(4) = New CFileColumn(4, 68, 20, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(5) = New CFileColumn(5, 88, 20, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(6) = New CFileColumn(6, 108, 1, DbType.String, True, "T", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(7) = New CFileColumn(7, 109, 6, DbType.Int32, True, "30000", CFileColumn.eAlineacion.Derecha)
            m_Columnas(8) = New CFileColumn(8, 115, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            For i As Integer = 9 To 12
                m_Columnas(i) = New CFileColumn(i, 145 + (i - 9) * 10, 10, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Next
            m_Columnas(13) = New CFileColumn(13, 185, 40, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = New CClusteredIndex(Me)
        End Sub

        ''' <summary>
        ''' Every server row in file order; an empty collection when the file is missing or empty.
        ''' </summary>
        Public Shared Function BuscarServidores(ByRef drs As CFileRows) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Tabla As CServidorFTPData
            Dim dr As CFileRow
            Dim i As Integer
            Try
                drs = New CFileRows
                Tabla = New CServidorFTPData
                If Not System.IO.File.Exists(Tabla.Ruta) Then Return Err
                Err = Tabla.AbrirFichero(True, System.IO.FileMode.Open)
                If Err.IsError Then Return Err
                Do
                    Err = Tabla.LeerAleatorio(i, dr)
                    If Err.IsError OrElse dr Is Nothing Then Exit Do
                    drs.Agregar(dr)
                    i += 1
                Loop
            Catch ex As Exception
                Err.Publish(ex, "CServidorFTPData::BuscarServidores()")
            Finally
                If Tabla IsNot Nothing Then Tabla.Dispose()
            End Try
            Return Err
        End Function

    End Class

End Namespace
