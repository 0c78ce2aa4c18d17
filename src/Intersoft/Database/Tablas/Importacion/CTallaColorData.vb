' Defines a fixed-width table of four columns: a description, a start position, a width and a
' wildcard value. It has no index and no search service, and its rows are written in file order
' only. Inicializado appends three sample rows: CodArticulo over positions 0 to 9, Color over 10
' to 13 and Talla over 14 to 17. Each part starts where the previous one ends (0+10=10, 10+4=14).
' Color and Talla carry "0000" as their wildcard value, four characters matching their width.
Imports System.IO
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database.Busqueda


Namespace Intersoft.Database.Tablas.Importacion
    Public Class CTallaColorData
        Inherits CFileTable

#Region " Declaraciones Constantes y Variables "

#End Region

#Region " Propiedades "
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "TCO"

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasImportacion.Dir
            End Get
        End Property

        ''' <summary>
        ''' These members have no explicit values, so they count from 0, and each one is also the
        ''' slot of its column in m_Columnas.
        ''' </summary>
        Public Enum CampoIndex
            c_DESCRIPCION
            c_POS
            c_ANCHO
            c_VALOR_COMODIN
        End Enum

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

#End Region

#Region "Constructor"

        Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
            MyBase.New(strDir, strFichero, strExtension, False)
            Inicializar()
        End Sub

        Sub New()
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
            Inicializar()
        End Sub
#End Region

#Region " Metodos "

        Private Sub Inicializar()

            'Creamos las columnas de la tabla
            ReDim m_Columnas(4)
            ' The columns are laid out as description at 0 for 15, position at 15 for 2, width at
            ' 17 for 2, and wildcard value at 19 for 18, giving 37 characters of field data. The
            ' two Int32 columns are two characters wide, enough for the seeded 0, 10, 14 and 4.
            m_Columnas(CampoIndex.c_DESCRIPCION) = New CFileColumn(CampoIndex.c_DESCRIPCION, _
                                        0, 15, DbType.String, True, "1", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_POS) = New CFileColumn(CampoIndex.c_POS, _
                                        15, 2, DbType.Int32, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_ANCHO) = New CFileColumn(CampoIndex.c_ANCHO, _
                                        17, 2, DbType.Int32, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_VALOR_COMODIN) = New CFileColumn(CampoIndex.c_VALOR_COMODIN, _
                                        19, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            ' Called only after all four columns are defined, so TamanoRegistro sees the complete
            ' m_Columnas.
            TamanoRegistro(m_TamanoReg)
        End Sub

        Private Function Inicializado() As IErrorDesc
            Dim rw As CFileRow
            Dim ed As New CErrorDesc
            Dim strNombreSP As String = "CArticuloData::Inicializado()"

            Try
                ' Here the row is created before the file is opened. A failure at either step
                ' returns through the Finally, which closes the file.
                ed = CrearFileRow(rw)
                If ed.IsError Then Return ed

                'Abrir el fichero
                ed = AbrirFichero(True, FileMode.OpenOrCreate)
                If ed.IsError Then Return ed

                rw(CampoIndex.c_DESCRIPCION) = "CodArticulo"
                ' POS and ANCHO receive numbers rather than strings because those columns are
                ' declared Int32.
                rw(CampoIndex.c_POS) = 0
                rw(CampoIndex.c_ANCHO) = 10
                ' - Aumentar el fichero con EOF caracteres al final del último fichero
                ed = AgregarAlFinal(rw)
                If ed.IsError Then
                    CerrarFichero()
                    Return ed
                End If

                rw(CampoIndex.c_DESCRIPCION) = "Color"
                rw(CampoIndex.c_POS) = 10
                rw(CampoIndex.c_ANCHO) = 4
                rw(CampoIndex.c_VALOR_COMODIN) = "0000"
                ' - Aumentar el fichero con EOF caracteres al final del último fichero
                ed = AgregarAlFinal(rw)
                If ed.IsError Then
                    CerrarFichero()
                    Return ed
                End If

                rw(CampoIndex.c_DESCRIPCION) = "Talla"
                rw(CampoIndex.c_POS) = 14
                rw(CampoIndex.c_ANCHO) = 4
                rw(CampoIndex.c_VALOR_COMODIN) = "0000"
                ' - Aumentar el fichero con EOF caracteres al final del último fichero
                ed = AgregarAlFinal(rw)
                If ed.IsError Then
                    CerrarFichero()
                    Return ed
                End If

            Catch ex As Exception
                ed.Publish(ex, strNombreSP)
            Finally
                CerrarFichero()
            End Try

            Inicializado = ed
        End Function


#End Region

#Region " Servicios "


#End Region

    End Class
End Namespace
