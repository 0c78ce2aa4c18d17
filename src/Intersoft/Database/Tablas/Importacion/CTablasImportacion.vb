Namespace Intersoft.Database.Tablas.Importacion

    ''' <summary>
    ''' The import tables (files received from the central) live in the DATOS folder.
    ''' </summary>
    Public Class CTablasImportacion

        Public Shared ReadOnly Property Dir() As String
            Get
                Return Preventa.Config.CConfigDir.GetDirectorio(Preventa.Config.CConfigDir.eCodDir.c_DIR_DATOS)
            End Get
        End Property

    End Class

End Namespace
