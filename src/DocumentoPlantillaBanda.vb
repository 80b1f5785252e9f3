Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO

''' <summary>
''' Rellena un xlsx de plantilla convertida a partir de la banda de datos que
''' declara: duplica la hoja moldeada las veces necesarias y escribe en cada página
''' sus filas, en el orden de las columnas del documento.
''' </summary>
''' <remarks>
''' Las filas llegan ya ordenadas por el invocador. Cada página admite tantas filas
''' como caben en la banda.
''' </remarks>
Public NotInheritable Class DocumentoPlantillaBanda

    ''' <summary>Modos de desborde: PAGINAR duplica la hoja las veces necesarias;
    ''' TRUNCAR deja una sola página, descarta las filas que no caben y avisa.</summary>
    Public Const ModoPaginar As String = "PAGINAR"

    Public Const ModoTruncar As String = "TRUNCAR"

    ''' <summary>Resultado de rellenar la banda.</summary>
    Public NotInheritable Class Resultado
        ''' <summary>Páginas generadas.</summary>
        Public Property Paginas As Integer
        ''' <summary>Filas escritas.</summary>
        Public Property FilasEscritas As Integer
        ''' <summary>Filas que no han cabido (se descartan).</summary>
        Public Property FilasDescartadas As Integer
        ''' <summary>Aviso que informa de las filas descartadas (si las hay).</summary>
        Public Property Aviso As String = ""
    End Class

    Private Sub New()
    End Sub

    ''' <param name="plantilla">Plantilla estructural.</param>
    ''' <param name="rutaTrabajo">Copia de trabajo (ya inicializada) a rellenar.</param>
    ''' <param name="contexto">Diccionario con los datos escalares resueltos
    ''' (cod_dato -> valor).</param>
    ''' <param name="filas">Datos de cada fila, ya ordenadas. Cada una es un
    ''' diccionario cod_dato -> valor: a cada columna de la banda se le asigna el
    ''' valor de su mismo cod_dato.</param>
    Public Shared Function Generar(plantilla As DocumentoPlantillaXlsx, rutaTrabajo As String, contexto As IDictionary(Of String, Object), filas As IList(Of IDictionary(Of String, Object))) As Resultado
        If plantilla Is Nothing Then Throw New ArgumentNullException("plantilla")
        If Not plantilla.TieneBanda Then _
            Throw New InvalidOperationException("La plantilla '" & plantilla.Cod & "' no declara banda de datos (hoja, fila inicio/fin y columnas).")
        If Not File.Exists(rutaTrabajo) Then Throw New FileNotFoundException("No se encuentra la copia de trabajo.", rutaTrabajo)

        ' A null row list counts as empty: PAGINAR still makes one page and TRUNCAR discards
        ' nothing.
        Dim filasDoc As IList(Of IDictionary(Of String, Object)) = If(filas, CType(New List(Of IDictionary(Of String, Object))(), IList(Of IDictionary(Of String, Object))))
        Dim filasPorPagina As Integer = plantilla.FilasPorPagina
        Dim resultado As New Resultado

        Dim paginas As Integer
        ' The mode is compared ignoring case, and any value other than TRUNCAR, blank included,
        ' paginates.
        If String.Equals(plantilla.ModoDesborde, ModoTruncar, StringComparison.OrdinalIgnoreCase) Then
            ' Una sola página: se recorta el desborde y se avisa.
            paginas = 1
            If filasDoc.Count > filasPorPagina Then
                ' For example, 30 rows with 25 per page leaves 5 discarded. Only the first 25 are
                ' written, because the loop below covers a single page.
                resultado.FilasDescartadas = filasDoc.Count - filasPorPagina
                resultado.Aviso = "El documento solo admite " & filasPorPagina.ToString(CultureInfo.InvariantCulture) &
                                  " lineas y se han dejado fuera " & resultado.FilasDescartadas.ToString(CultureInfo.InvariantCulture) & "."
            End If
        Else
            ' Se pagina todo el contenido, tan largo como sea.
            paginas = Math.Max(1, CInt(Math.Ceiling(CDbl(filasDoc.Count) / filasPorPagina)))
        End If

        Using ed = New DocumentoXlsxEditor(rutaTrabajo)
            ' Hojas de cada página: la original y las duplicadas a continuación.
            Dim hojasPagina As New List(Of String) From {plantilla.HojaBanda}
            ' This loop does not run for one page. Copies are named like "Sheet (2)" and "Sheet
            ' (3)". They are made before anything is written, so they copy the template sheet and
            ' not page 1's data.
            For p As Integer = 2 To paginas
                hojasPagina.Add(ed.DuplicarHoja(plantilla.HojaBanda,
                                                plantilla.HojaBanda & " (" & p.ToString(CultureInfo.InvariantCulture) & ")"))
            Next

            For i As Integer = 0 To hojasPagina.Count - 1
                Dim hoja As String = hojasPagina(i)

                ' Mantiene el formato moldeado de las filas de datos: la primera
                ' fila marca el estilo y las siguientes se copian de ella.
                ed.IgualarEstiloFilas(hoja, plantilla.FilaDatosInicio, plantilla.FilaDatosInicio + 1, plantilla.FilaDatosFin)

                ' Datos escalares: los de otras hojas se escriben una sola vez;
                ' los de la hoja de la banda, en cada página.
                For Each c In plantilla.Celdas
                    ' The sheet name is trimmed on the cell side only. A cell on any other sheet
                    ' is written on the first pass, so PAGINA there always resolves to page 1.
                    If Not String.Equals(c.Hoja.Trim(), plantilla.HojaBanda, StringComparison.OrdinalIgnoreCase) Then
                        If i = 0 Then ed.Escribir(c.Hoja, c.Ref, ResolverEscalar(c, contexto, paginas, i + 1))
                    Else
                        ' Scalars on the band sheet are rewritten on every page, so each page gets
                        ' its own PAGINA value.
                        ed.Escribir(hoja, c.Ref, ResolverEscalar(c, contexto, paginas, i + 1))
                    End If
                Next

                ' Las filas de la banda, en su orden, según el espacio de la página.
                For f As Integer = 0 To filasPorPagina - 1
                    ' For example, on the second page (i = 1) with 25 per page, slot f = 3 takes
                    ' row 28.
                    Dim idxFila As Integer = i * filasPorPagina + f
                    ' Slots past the last row get no row and are written blank, which clears the
                    ' template's band on the last page.
                    Dim fila = CType(If(idxFila < filasDoc.Count, filasDoc(idxFila), Nothing), IDictionary(Of String, Object))
                    Dim filaHoja As Integer = plantilla.FilaDatosInicio + f
                    For Each col In plantilla.Columnas
                        Dim cel = col.Letra & filaHoja.ToString(CultureInfo.InvariantCulture)
                        ed.Escribir(hoja, cel, ResolverCelda(col, fila))
                    Next
                    ' Only real rows are counted. In TRUNCAR mode this stops at FilasPorPagina.
                    If fila IsNot Nothing Then resultado.FilasEscritas += 1
                Next
            Next

            ed.Guardar()
        End Using

        resultado.Paginas = paginas
        Return resultado
    End Function

    ''' <summary>Valor de una celda de la banda, según su código de dato. Las filas
    ''' vienen indexadas por el código de dato, así una columna toma el valor de su
    ''' misma fila aunque ocupe distinta posición.</summary>
    Private Shared Function ResolverCelda(col As DocumentoPlantillaXlsx.Columna, fila As IDictionary(Of String, Object)) As Object
        If col Is Nothing Then Return ""
        Select Case col.CodDato
            ' On an empty slot a LITERAL column stays blank, so fixed text appears only beside
            ' rows that hold data.
            Case "LITERAL"
                If fila Is Nothing Then Return ""
                Return col.ValorFijo

            Case "VACIO"
                Return ""
        End Select
        If fila Is Nothing Then Return ""
        Dim valor As Object = Nothing
        ' A key present with a null value is written blank, the same as a missing key.
        If fila.TryGetValue(col.CodDato, valor) Then Return If(valor, "")
        ' La fila no tiene ese dato: la casilla queda en blanco.
        Return ""
    End Function

    ''' <summary>Valor de un dato escalar. La paginación (PAGINA, PAGINAS o
    ''' PAGINA_DE) se resuelve sobre las páginas que tendrá el documento.
    ''' Un código no reconocido sale en blanco.</summary>
    Private Shared Function ResolverEscalar(c As DocumentoPlantillaXlsx.Celda, contexto As IDictionary(Of String, Object), paginas As Integer, pagina As Integer) As Object
        ' Reserved codes are checked before the context, so a context entry with one of these
        ' names is never used.
        Select Case c.CodDato
            Case "LITERAL"
                Return c.ValorFijo

            Case "VACIO"
                Return ""

            Case "PAGINA"
                Return pagina.ToString(CultureInfo.InvariantCulture)

            Case "PAGINAS"
                Return paginas.ToString(CultureInfo.InvariantCulture)

            ' For example, page 2 of 3 gives "2 / 3".
            Case "PAGINA_DE"
                Return pagina.ToString(CultureInfo.InvariantCulture) & " / " & paginas.ToString(CultureInfo.InvariantCulture)
        End Select
        If contexto Is Nothing Then Return ""
        Dim valor As Object = Nothing
        If contexto.TryGetValue(c.CodDato, valor) Then Return If(valor, "")
        Return ""
    End Function

End Class
