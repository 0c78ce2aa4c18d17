Namespace Intersoft.Database.Busqueda
    ''' <summary>
    ''' Criterio de búsqueda sobre el texto de un registro. Comparar devuelve un valor negativo
    ''' si el registro va antes que la clave, 0 si coinciden y positivo si va después.
    ''' </summary>
    Public Interface IBusqueda
        Function Comparar(ByVal Texto As String) As Integer
    End Interface

    ''' <summary>
    ''' Búsqueda por el valor de una columna, con el formato con que la columna lo graba
    ''' </summary>
    Public Class CBusquedaCampo
        Implements IBusqueda

        Private m_Columna As CFileColumn
        Private m_Valor As Object
        Private m_Clave As String

        Public Sub New(ByVal Columna As CFileColumn)
            m_Columna = Columna
        End Sub

        Public Property Valor() As Object
            Get
                Return m_Valor
            End Get
            Set(ByVal Value As Object)
                m_Valor = Value
                ' Los textos se alinean como en la columna aunque lleguen con relleno
                If TypeOf Value Is String Then Value = CStr(Value).Trim
                m_Clave = m_Columna.FormatToString(Value).PadRight(m_Columna.Ancho).Substring(0, m_Columna.Ancho)
            End Set
        End Property

        Public Function Comparar(ByVal Texto As String) As Integer Implements IBusqueda.Comparar
            Dim strCampo As String = Texto.PadRight(m_Columna.Posicion + m_Columna.Ancho).Substring(m_Columna.Posicion, m_Columna.Ancho)
            Return Math.Sign(String.CompareOrdinal(strCampo, m_Clave))
        End Function
    End Class

    ''' <summary>
    ''' Búsqueda por un trozo del texto del registro (claves compuestas)
    ''' </summary>
    Public Class CBusquedaTexto
        Implements IBusqueda

        Private m_Inicio As Integer
        Private m_Longitud As Integer
        Private m_Texto As String = ""

        ''' <param name="Inicio">Posición del primer carácter de la clave en el registro</param>
        ''' <param name="Longitud">Número de caracteres de la clave</param>
        Public Sub New(ByVal Inicio As Integer, ByVal Longitud As Integer)
            m_Inicio = Inicio
            m_Longitud = Longitud
        End Sub

        Public Property TextoABuscar() As String
            Get
                Return m_Texto
            End Get
            Set(ByVal Value As String)
                m_Texto = Value.PadRight(m_Longitud).Substring(0, m_Longitud)
            End Set
        End Property

        Public Function Comparar(ByVal Texto As String) As Integer Implements IBusqueda.Comparar
            Dim strCampo As String = Texto.PadRight(m_Inicio + m_Longitud).Substring(m_Inicio, m_Longitud)
            Return Math.Sign(String.CompareOrdinal(strCampo, m_Texto))
        End Function
    End Class
End Namespace
