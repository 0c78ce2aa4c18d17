Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Database.Tablas.Configuracion

    ''' <summary>
    ''' The files configured per server and direction, in the CONFIG folder (FTR + company code +
    ''' ".CFG"). Record: server code 0-2 (3), direction 3 (1: "I" import, "E" export), file name
    ''' 4-33 (30: for import the remote name without the agent code, e.g. "ART01.DAT"; for export a
    ''' pattern, e.g. "*.DES"), base name 34-63 (30: for import the local name), local folder
    ''' 64-143 (80, ending with a separator).
    ''' </summary>
    Public Class CFileTransferData
        Inherits CFileTable

        Public Enum eDireccion
            e_Importacion = 0
            e_Exportacion
        End Enum

        Protected Shared m_ExtensionFichero As String = "CFG"
        Protected Shared m_NombreFichero As String = "FTR"

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

        Public Sub New()
            MyBase.New(CTablasConfiguracion.Dir, NombreFichero, m_ExtensionFichero, False)
            ReDim m_Columnas(5)
            m_Columnas(0) = New CFileColumn(0, 0, 3, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(1) = New CFileColumn(1, 3, 1, DbType.String, True, "I", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(2) = New CFileColumn(2, 4, 30, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(3) = New CFileColumn(3, 34, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(4) = New CFileColumn(4, 64, 80, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.TamanoRegistro(m_TamanoReg)
        End Sub

        ''' <summary>
        ''' The rows of one server and direction, in file order; none when the file is missing.
        ''' With bAbrirFichero False the caller must have the file open.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal CodServidor As String, ByVal Dir As eDireccion, _
                                        ByRef drs As CFileRows, ByVal bAbrirFichero As Boolean) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim dr As CFileRow
            Dim i As Integer
            Dim Letra As String = IIf(Dir = eDireccion.e_Importacion, "I", "E")
            Try
                drs = New CFileRows
                If bAbrirFichero Then
                    If Not System.IO.File.Exists(Me.Ruta) Then Return Err
                    Err = AbrirFichero(True, System.IO.FileMode.Open)
                    If Err.IsError Then Return Err
                End If
                Do
                    Err = LeerAleatorio(i, dr)
                    If Err.IsError OrElse dr Is Nothing Then Exit Do
                    If CStr(dr.Value(0)).Trim = CodServidor.Trim AndAlso CStr(dr.Value(1)).Trim.ToUpper = Letra Then
                        drs.Agregar(dr)
                    End If
                    i += 1
                Loop
            Catch ex As Exception
                Err.Publish(ex, "CFileTransferData::BuscarPorCodigo('" & CodServidor & "')")
            Finally
                If bAbrirFichero Then Me.CerrarFichero()
            End Try
            Return Err
        End Function

    End Class

End Namespace
