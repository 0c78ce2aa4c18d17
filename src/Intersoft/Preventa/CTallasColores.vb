' Splits article codes into a model part and up to three series parts, and builds the lists of
' series values offered for sale for one model. CargarTallasColores creates a shared instance only
' when the configuration reports size/color sales. Its constructor reads the format rows and
' prepares the article table with the model length. BuscarArticulo then finds the first article of
' a model, how many rows share it and, for a complete code, the exact article, and CargarSeries
' reads those consecutive rows into Serie1 to Serie3. Article files are opened and closed within
' each call, and CargarSeries does not reload a model that is already loaded.
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database.Tablas.Importacion
Imports PocketPC.Intersoft.Database.Tablas.Configuracion

'CTALLASCOLORES
'Descripción:
'Clase que trata la obtencion de las diferentes Series de un articulo para las ventas por Tallas/Colores
'Hay 2 conceptos que necesarios definir:
' - SERIE: Es la columna donde se visualizan las diferentes series de un articulo, por ejemplo, las tallas, los colores, etc.
' - BLOQUE: Es el conjunto de observaciones del catalogo que tienen el mismo modelo de articulo. Por ejemplo, una chaqueta puede tener 3 referencias de colores, de esta forma
'           el bloque es el conjunto de todas las observaciones para ese modelo, 3 observaciones en el catalogo de articulos.

Namespace Intersoft.Preventa

Public Class CTallasColores
    Implements IDisposable

    'Almacena el modelo del articulo de fijado
    Protected m_Modelo As String
    ''' <summary>
    ''' Shared instance, which is Nothing until CargarTallasColores succeeds with size/color sales
    ''' reported, and again after LiberarTallasColores.
    ''' </summary>
    Protected Shared g_objTallasColores As CTallasColores
    ''' <summary>
    ''' Filled by CargarSeries: Serie2 items take their Serie1 value as parent, and Serie3 items
    ''' take their Serie2 value.
    ''' </summary>
    Protected m_Serie1 As SerieItemLista
    Protected m_Serie2 As SerieItemLista
    Protected m_Serie3 As SerieItemLista
    ''' <summary>
    ''' Format rows in file order, where row 0 is the model part and rows 1 to 3 are the series. The
    ''' columns used are 0 caption, 1 start, 2 length and 3 wildcard value.
    ''' </summary>
    Protected m_drsFormato As CFileRows
    'ARTICULO GENERICO
    Protected m_dbArticulo As CArticuloData

    Public Shared ReadOnly Property GlobalTallasColores() As CTallasColores
        Get
            Return g_objTallasColores
        End Get
    End Property

    Public Property Serie1() As SerieItemLista
        Get
            Return m_Serie1
        End Get
        Set(ByVal Value As SerieItemLista)
            m_Serie1 = Value
        End Set
    End Property

    Public Property Serie2() As SerieItemLista
        Get
            Return m_Serie2
        End Get
        Set(ByVal Value As SerieItemLista)
            m_Serie2 = Value
        End Set
    End Property

    Public Property Serie3() As SerieItemLista
        Get
            Return m_Serie3
        End Get
        Set(ByVal Value As SerieItemLista)
            m_Serie3 = Value
        End Set
    End Property


    Public Shared Sub LiberarTallasColores()

        If Not (g_objTallasColores Is Nothing) Then
            g_objTallasColores.Dispose()
            g_objTallasColores = Nothing
        End If

    End Sub


    ''' <summary>
    ''' The old instance is discarded first, so a failed configuration read or an absent setting
    ''' leaves GlobalTallasColores as Nothing. An exception from the constructor is not caught here
    ''' and reaches the caller.
    ''' </summary>
    Public Shared Function CargarTallasColores() As IErrorDesc

        Dim Existe As Boolean
        Dim cError As New CErrorDesc

        Try

            LiberarTallasColores()

            cError = CDatosConfigData.GetTallasColores(Existe)

            If Not cError.IsError Then
                If Existe Then
                    g_objTallasColores = New CTallasColores()
                End If
            End If

        Finally

            CargarTallasColores = cError

        End Try

    End Function


    Public ReadOnly Property drsFormato() As CFileRows
        Get
            Return m_drsFormato
        End Get
    End Property

    ''' <summary>
    ''' Failing to open the format file is rethrown as a plain exception. With no Catch it reaches
    ''' the caller, while the Finally still releases the format file.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Dim cError As New CErrorDesc
        Dim dbTallas As CTallaColorData
        Dim dr As CFileRow
        Dim Longitud As Integer
        Dim i As Integer
        Dim strDirTemporales As String

        Try
            m_Serie1 = New SerieItemLista()
            m_Serie2 = New SerieItemLista()
            m_Serie3 = New SerieItemLista()

            m_drsFormato = New CFileRows()

            dbTallas = New CTallaColorData()

            cError = dbTallas.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)

            If cError.IsError Then
                Throw New Exception(cError.InnerException.Message)
            End If

            ' Rows are read at positions 0, 1, 2 and so on until a position yields no row.
            Do
                cError = dbTallas.LeerAleatorio(i, dr)

                If Not (dr Is Nothing) Then
                    m_drsFormato.Agregar(dr)
                    If (i = 0) Then Longitud = dr.Value(2)
                Else
                    Exit Do
                End If

                i = i + 1
            Loop

            strDirTemporales = Config.CConfigDir.GetDirectorio(Config.CConfigDir.eCodDir.c_DIR_TEMP)
            m_dbArticulo = New CArticuloData(True, Longitud)

        Finally
            If Not (dbTallas Is Nothing) Then
                dbTallas.Dispose()
                dbTallas = Nothing
            End If

            ' The article table is left closed here, and BuscarArticulo opens and closes it on
            ' each search.
            If Not (m_dbArticulo Is Nothing) Then
                m_dbArticulo.CerrarFichero()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Pads the code on the left with spaces to 18 characters and cuts one trimmed piece per format
    ''' row at that row's start and length. For example, with rows (start 0, length 12), (12, 3) and
    ''' (15, 3) it returns the model from characters 0-11 and the series from 12-14 and 15-17.
    ''' Entries with no format row stay Nothing, which CargarSeries reads as an absent series level,
    ''' and a row reaching past the padded code raises ArgumentOutOfRangeException.
    ''' </summary>
    Public Function TrocearCodigo(ByVal strCodArticulo As String) As String()

        Dim strAux() As String
        Dim dr As CFileRow
        Dim i As Integer

        ReDim strAux(4)

        strCodArticulo = strCodArticulo.PadLeft(18, " ")

        For i = 0 To m_drsFormato.Count - 1

            dr = m_drsFormato.Item(i)

            strAux(i) = strCodArticulo.Substring(dr.Value(1), dr.Value(2)).Trim
        Next i

        Return strAux

    End Function

    ''' <summary>
    ''' Builds candidate splits, one per format row, for codes that may lack trailing series. The
    ''' start column is ignored: the model is read at a moving position and the series follow it
    ''' back to back, by length only.
    ''' </summary>
    Public Function TrocearCodigo2(ByVal strCodArticulo As String) As Collection

        'Descripcion:
        'Funcion que a partir de un codigo de articulo Modelo+Serie1+Serie2, te trocea el codigo en las 3 partes
        'Devuelve un string array con los 3 elementos
        'Entradas (2)
        'Salidas (1)
        '- strCodArticulo    As String
        Dim strAux() As String
        Dim dr As CFileRow
        Dim Longitud As Integer
        Dim PosicionInicial As Integer
        Dim Offset As Integer
        Dim PosicionFinal As Integer
        Dim Filtro As Collection

        ReDim strAux(4)

        Filtro = New Collection()

        strCodArticulo = strCodArticulo.PadLeft(18, " ")

        PosicionFinal = m_drsFormato.Count - 1

        PosicionInicial = 0

        For i As Integer = 0 To m_drsFormato.Count - 1

            'Pongo a Nothing los elementos del array
            For x As Integer = 0 To 4
                strAux(x) = Nothing
            Next

            dr = m_drsFormato.Item(0)
            Longitud = dr.Value(2)
            ' If the model no longer fits in the padded code it becomes Nothing, and the candidate
            ' is dropped below.
            Try
                strAux(0) = strCodArticulo.Substring(PosicionInicial, Longitud).Trim()
            Catch ex As ArgumentOutOfRangeException
                strAux(0) = Nothing
            End Try


            Offset = 0

            For x As Integer = 1 To 3
                If (x < m_drsFormato.Count) Then
                    dr = m_drsFormato.Item(x)
                    ' A series piece past the end of the code becomes Nothing, so this candidate
                    ' lacks that level.
                    Try
                        strAux(x) = strCodArticulo.Substring(PosicionInicial + Offset + Longitud, dr.Value(2)).Trim
                    Catch ex As ArgumentOutOfRangeException
                        strAux(x) = Nothing
                    End Try

                    Offset = Offset + dr.Value(2)
                End If
            Next

            ' The position moves on by the last format row's length. For example, with lengths 12,
            ' 3 and 3 on the 18-character code, pass 1 gives model 0-11 with both series, pass 2
            ' gives model 3-14 with one series at 15-17, and pass 3 gives model 6-17 with none.
            dr = m_drsFormato.Item(PosicionFinal)
            PosicionInicial = PosicionInicial + dr.Value(2)

            ' Only candidates with a non-blank model are kept, in pass order, so the result may be
            ' empty.
            If Not (strAux(0) Is Nothing) AndAlso strAux(0).Length > 0 Then
                Dim objCadena As String()
                'Tengo que clonar porque paso un objeto REF
                ReDim objCadena(4)
                ' Without this copy every entry would be the same array, holding the values of the
                ' last pass.
                For x As Integer = 0 To 4
                    objCadena(x) = strAux(x)
                Next
                Filtro.Add(objCadena)
            End If
        Next

        Return Filtro

    End Function


    ''' <summary>
    ''' Tries the candidates from TrocearCodigo2, most series first, and stops at the first whose
    ''' model exists in the article table. It returns that model's first row and row count. The
    ''' exact article is looked up only for a candidate with every series level, and not when one of
    ''' them equals its wildcard. With no match both rows stay Nothing, and iNumArticulos and
    ''' strTroceoCodigo keep their previous values.
    ''' </summary>
    Public Function BuscarArticulo(ByVal strCodArticulo As String, _
                                    ByRef drPrimerArticulo As CFileRow, _
                                    ByRef drArticuloBuscado As CFileRow, _
                                    ByRef iNumArticulos As Integer, _
                                    ByRef strTroceoCodigo() As String) As IErrorDesc

        Dim cError As New CErrorDesc
        Dim dr As CFileRow
        Dim Signatura As String = "CTallasColores::BuscarArticulo"
        Dim Filtro As Collection
        Dim strAux() As String
        Dim objIndex As CRangeIndex
        Dim NumSeries As Integer
        Dim i As Integer

        Try
            drPrimerArticulo = Nothing
            drArticuloBuscado = Nothing

            cError = m_dbArticulo.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)

            If cError.IsError Then
                Return cError
            End If

            Filtro = TrocearCodigo2(strCodArticulo)

            If Filtro.Count = 0 Then
                Exit Try
            End If

            For Each strAux In Filtro

                NumSeries = 0

                For j As Integer = 1 To 3
                    If Not (strAux(j) Is Nothing) Then
                        NumSeries = NumSeries + 1
                    End If
                Next

                ' The model is searched through the article table's range index 2, and
                ' BuscarPrimero gives the first matching row.
                objIndex = m_dbArticulo.Index(2)

                objIndex.ObjetoBusquedaDicotomica.Valor = strAux(0)
                cError = objIndex.BuscarPrimero(objIndex.ObjetoBusquedaDicotomica, drPrimerArticulo)

                If cError.IsError Then
                    Return cError
                End If

                If Not (drPrimerArticulo Is Nothing) Then
                    iNumArticulos = objIndex.NumeroRegistros(objIndex.ObjetoBusquedaDicotomica)

                    ' These are equal only for a candidate with a value at every series level.
                    If NumSeries = (m_drsFormato.Count - 1) Then
                        For i = 0 To m_drsFormato.Count - 2
                            ' A series equal to its wildcard ends the search with the model
                            ' results only: drArticuloBuscado stays Nothing and strTroceoCodigo is
                            ' not assigned.
                            If strAux(i + 1).Trim() = CStr(m_drsFormato.Item(i + 1).Value(3)).Trim() Then
                                Return cError
                            End If
                        Next

                        cError = m_dbArticulo.BuscarPorCodigo(strCodArticulo, dr, False)

                        If cError.IsError Then
                            Return cError
                        End If

                        drArticuloBuscado = dr
                    End If

                    strTroceoCodigo = strAux

                    Return cError
                End If
            Next

            Exit Try
        Catch ex As Exception
            cError.Publish(ex, Signatura)
        Finally

            ' This is reached on every path, including the Returns inside the Try, so the table is
            ' closed after each call.
            If (m_dbArticulo.EstaAbierto) Then
                m_dbArticulo.CerrarFichero()
            End If
        End Try

        Return cError

    End Function


    'Si numero = 1 solo carga abre una row en el primero, si es mayor de 1, las carga
    Public Function CargarSeries(ByVal CodigoBuscado As String, _
         ByVal drPrimero As CFileRow, _
         ByVal drBuscado As CFileRow, _
         ByVal Numero As Integer, _
         Optional ByVal Tarifa As Integer = 1) As CErrorDesc
        'Cargamos las SERIES!!

        Dim i As Integer
        ' CargarSeries reads Numero rows from drPrimero's position, matching the first row and row
        ' count that BuscarArticulo returns. It records each new series value with its display
        ' name and, for the deepest level only, its price in the given tariff.
        Dim dbSerie1 As CTallaColorSerieData
        Dim dbSerie2 As CTallaColorSerieData
        Dim dbSerie3 As CTallaColorSerieData
        Dim cError As New CErrorDesc
        Dim drColor As CFileRow
        Dim strAux() As String
        Dim Precio As Decimal
        Dim ActivadaSerie1 As Boolean
        Dim ActivadaSerie2 As Boolean
        Dim ActivadaSerie3 As Boolean
        Dim dbArticulo As New CArticuloData
        Dim dr As CFileRow
        Dim DescComodin1 As String = ""
        Dim DescComodin2 As String = ""
        Dim DescComodin3 As String = ""
        Dim iPosInicial As Integer

        Try

            strAux = TrocearCodigo(drPrimero.Value(0))

            ' An unchanged model keeps the lists and prices already loaded, even if Tarifa differs
            ' from the earlier call.
            If (m_Modelo = strAux(0)) Then
                Return cError
            End If

            m_Modelo = strAux(0)

            m_Serie1.Clear()
            m_Serie2.Clear()
            m_Serie3.Clear()

            m_Serie1.Descripcion = ""
            m_Serie2.Descripcion = ""
            m_Serie3.Descripcion = ""

            ' ActivadaSerieN is set only by these calls. While it is False, the code itself
            ' becomes the display name without a series table lookup.
            CDatosConfigData.GetDescripcionSerie(1, ActivadaSerie1)
            CDatosConfigData.GetDescripcionSerie(2, ActivadaSerie2)
            CDatosConfigData.GetDescripcionSerie(3, ActivadaSerie3)

            dbArticulo = New CArticuloData()
            cError = dbArticulo.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If cError.IsError Then
                Return cError
            End If

            'Recorremos la tabla de colores para obtener los uniformes
            dbSerie1 = New CTallaColorSerieData(CTallaColorSerieData.eSerie.eSerie1)
            cError = dbSerie1.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If cError.IsError Then
                Return cError
            End If
            dbSerie2 = New CTallaColorSerieData(CTallaColorSerieData.eSerie.eSerie2)
            cError = dbSerie2.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If cError.IsError Then
                Return cError
            End If
            dbSerie3 = New CTallaColorSerieData(CTallaColorSerieData.eSerie.eSerie3)
            cError = dbSerie3.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If cError.IsError Then
                Return cError
            End If

            ' Wildcards and captions come from the shared instance's format rows, and a level with
            ' no format row keeps the empty caption set above.
            If (GlobalTallasColores.drsFormato.Count > 1) Then
                m_Serie1.ValorComodin = CStr(GlobalTallasColores.drsFormato.Item(1).Value(3))
                DescComodin1 = CStr(GlobalTallasColores.drsFormato.Item(1).Value(0)).Trim
                m_Serie1.Descripcion = DescComodin1
            End If

            If (GlobalTallasColores.drsFormato.Count > 2) Then
                m_Serie2.ValorComodin = CStr(GlobalTallasColores.drsFormato.Item(2).Value(3))
                DescComodin2 = CStr(GlobalTallasColores.drsFormato.Item(2).Value(0)).Trim
                m_Serie2.Descripcion = DescComodin2
            End If

            If (GlobalTallasColores.drsFormato.Count > 3) Then
                m_Serie3.ValorComodin = CStr(GlobalTallasColores.drsFormato.Item(3).Value(3))
                DescComodin3 = CStr(GlobalTallasColores.drsFormato.Item(3).Value(0)).Trim
                m_Serie3.Descripcion = DescComodin3
            End If


            iPosInicial = drPrimero.Posicion

            'PARA OPTIMIZAR LA VELOCIDAD !!!
            'Mientras sea el mismo modelo vamos cargando todas las series
            For i = iPosInicial To iPosInicial + Numero - 1

                ' A position that yields no row, such as one past the end of the table, ends the
                ' loop early.
                dbArticulo.LeerAleatorio(i, dr)

                If Not (dr Is Nothing) Then
                    ' Only the deepest existing level gets a price: Serie1 with one series (2
                    ' format rows), Serie2 with two and Serie3 with three. Shallower levels get 0.
                    Precio = 0

                    strAux = TrocearCodigo(dr.Value(0))

                    'SERIE1!!!
                    If Not (strAux(1) Is Nothing) Then
                        ' Serie1 items all have parent "", so the group start stays 0 and the
                        ' whole list is checked, which means each value is added once.
                        If Not m_Serie1.Existe(strAux(1), "", True) Then
                            If (m_drsFormato.Count = 2) Then
                                PrecioArticulo(Tarifa, dr, Precio)
                            End If

                            ' A wildcard value is shown as the translated "Sin " plus the level
                            ' caption. Other values take column 1 of their series table row, or
                            ' the code itself when none is found.
                            If (strAux(1) = m_Serie1.ValorComodin) Then
                                m_Serie1.Agregar(strAux(1), CIdiomaData.TRANS("Sin " & DescComodin1), "", Precio)
                            Else
                                drColor = Nothing

                                If (ActivadaSerie1) Then dbSerie1.BuscarPorCodigo(strAux(1), drColor, False)

                                If Not (drColor Is Nothing) Then
                                    m_Serie1.Agregar(strAux(1), drColor.Value(1), "", Precio)
                                Else
                                    m_Serie1.Agregar(strAux(1), strAux(1), "", Precio)
                                End If
                            End If
                        End If
                    End If

                    'SERIE2!!!
                    If Not (strAux(2) Is Nothing) Then
                        ' Existe scans only from the start of the current parent group, so values
                        ' repeated under one parent are skipped while its rows are consecutive. If
                        ' that parent returns after another, its values are added again.
                        If Not m_Serie2.Existe(strAux(2), strAux(1), True) Then
                            If (m_drsFormato.Count = 3) Then
                                PrecioArticulo(Tarifa, dr, Precio)
                            End If

                            If (strAux(2) = m_Serie2.ValorComodin) Then
                                m_Serie2.Agregar(strAux(2), CIdiomaData.TRANS("Sin " & DescComodin2), strAux(1), Precio)
                            Else
                                drColor = Nothing

                                If (ActivadaSerie2) Then dbSerie2.BuscarPorCodigo(strAux(2), drColor, False)

                                If Not (drColor Is Nothing) Then
                                    m_Serie2.Agregar(strAux(2), drColor.Value(1), strAux(1), Precio)
                                Else
                                    m_Serie2.Agregar(strAux(2), strAux(2), strAux(1), Precio)
                                End If
                            End If
                        End If
                    End If

                    'SERIE3!!!
                    If Not (strAux(3) Is Nothing) Then
                        If Not m_Serie3.Existe(strAux(3), strAux(2), True) Then
                            ' This is called without a check because a Serie3 value exists only
                            ' when all three series are defined, making it the deepest level.
                            PrecioArticulo(Tarifa, dr, Precio)

                            If (strAux(3) = m_Serie3.ValorComodin) Then
                                m_Serie3.Agregar(strAux(3), CIdiomaData.TRANS("Sin " & DescComodin3), strAux(2), Precio)
                            Else
                                drColor = Nothing

                                If (ActivadaSerie3) Then dbSerie3.BuscarPorCodigo(strAux(3), drColor, False)

                                If Not (drColor Is Nothing) Then
                                    m_Serie3.Agregar(strAux(3), drColor.Value(1), strAux(2), Precio)
                                Else
                                    m_Serie3.Agregar(strAux(3), strAux(3), strAux(2), Precio)
                                End If
                            End If
                        End If
                    End If

                Else
                    Exit For
                End If
            Next

        Catch ex As Exception
            cError.Publish(ex, Nothing)
            Return cError
        Finally
            ' After a failure no model counts as loaded, so the next call reads the lists again.
            If cError.IsError Then m_Modelo = Nothing
            ' This runs after the early returns too, and series tables that were never opened are
            ' still Nothing here.
            If Not (dbArticulo Is Nothing) Then
                dbArticulo.Dispose()
                dbArticulo = Nothing
            End If

            If Not (dbSerie1 Is Nothing) Then
                dbSerie1.Dispose()
                dbSerie1 = Nothing
            End If

            If Not (dbSerie2 Is Nothing) Then
                dbSerie2.Dispose()
                dbSerie2 = Nothing
            End If

            If Not (dbSerie3 Is Nothing) Then
                dbSerie3.Dispose()
                dbSerie3 = Nothing
            End If
        End Try

        Return cError

    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not (m_dbArticulo Is Nothing) Then
            m_dbArticulo.Dispose()
            m_dbArticulo = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Tariffs 2 to 10 read column tariff + 2 (columns 4 to 12), while 1 and any other number, such
    ''' as 0 or 11, read column 3. For example, tariff 4 reads column 6.
    ''' </summary>
    Private Sub PrecioArticulo(ByVal Tarifa As Integer, ByVal drArticulo As CFileRow, ByRef Precio As Decimal)

        Select Case Tarifa
            Case 10
                Precio = drArticulo.Value(12)
            Case 9
                Precio = drArticulo.Value(11)
            Case 8
                Precio = drArticulo.Value(10)
            Case 7
                Precio = drArticulo.Value(9)
            Case 6
                Precio = drArticulo.Value(8)
            Case 5
                Precio = drArticulo.Value(7)
            Case 4
                Precio = drArticulo.Value(6)
            Case 3
                Precio = drArticulo.Value(5)
            Case 2
                Precio = drArticulo.Value(4)
            Case Else
                Precio = drArticulo.Value(3)
        End Select

    End Sub

End Class
End Namespace
