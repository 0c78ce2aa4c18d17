Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Tools

Namespace Intersoft.Database.Tablas.Configuracion

    ''' <summary>
    ''' Switches of the device, one record in the CONFIG folder (DCF + company code + ".CFG"):
    ''' sizes and colours 0 (1), descriptions of series 1, 2 and 3 at 1, 2 and 3 (1 each); "S" on,
    ''' "N" off. Without the file every switch is off.
    ''' </summary>
    Public Class CDatosConfigData
        Inherits CFileTable

        Public Enum CampoIndex
            c_TALLAS_COLORES = 0
            c_DESC_SERIE1
            c_DESC_SERIE2
            c_DESC_SERIE3
        End Enum

        Protected Shared m_ExtensionFichero As String = "CFG"
        Protected Shared m_NombreFichero As String = "DCF"

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

        Public Sub New()
            MyBase.New(CTablasConfiguracion.Dir, NombreFichero, m_ExtensionFichero, False)
            ReDim m_Columnas(4)
            For i As Integer = 0 To 3
                m_Columnas(i) = New CFileColumn(i, i, 1, DbType.String, False, "N", CFileColumn.eAlineacion.Izquierda)
            Next
            Me.TamanoRegistro(m_TamanoReg)
        End Sub

        ''' <summary>
        ''' Reads one switch of the first record; False when the file or the record is missing.
        ''' </summary>
        Private Shared Function LeerSwitch(ByVal Campo As CampoIndex, ByRef Valor As Boolean) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Tabla As CDatosConfigData
            Dim dr As CFileRow
            Valor = False
            Try
                Tabla = New CDatosConfigData
                If Not System.IO.File.Exists(Tabla.Ruta) Then Return Err
                Err = Tabla.AbrirFichero(False, System.IO.FileMode.Open)
                If Err.IsError Then Return Err
                Err = Tabla.LeerAleatorio(0, dr)
                If Not Err.IsError AndAlso dr IsNot Nothing Then Valor = CConversion.FromCharToBool(CStr(dr.Value(Campo)))
            Catch ex As Exception
                Err.Publish(ex, "CDatosConfigData::LeerSwitch(" & Campo & ")")
            Finally
                If Tabla IsNot Nothing Then Tabla.Dispose()
            End Try
            Return Err
        End Function

        Public Shared Function GetTallasColores(ByRef Existe As Boolean) As IErrorDesc
            Return LeerSwitch(CampoIndex.c_TALLAS_COLORES, Existe)
        End Function

        Public Shared Function GetDescripcionSerie(ByVal NumSerie As Integer, ByRef Activada As Boolean) As IErrorDesc
            Return LeerSwitch(CType(NumSerie, CampoIndex), Activada)
        End Function

    End Class

End Namespace
