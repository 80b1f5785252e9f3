Imports System.Globalization

''' <summary>Consultas y lógica de selección de la dinamométrica por par de apriete
''' (workflow Flange/Joint Progress). Política: diversidad de balanzas del día entre
''' apretadores; la balanza propia o la mejor válida se reutilizan ante la duda. Todo
''' respeta los rangos y la calibración vigente a la FECHA de apriete (no a hoy), y
''' jamás usa dinamométrica dada de baja (f_eliminar <> NULL).</summary>
Public Module BridasDinamometricasConsultas

    ''' <summary>
    ''' One generator is shared by the module so that picks made in quick succession do not reuse
    ''' the same time-based seed.
    ''' </summary>
    Private ReadOnly Aleatorio As New Random()

    ''' <summary>Lista de dinamométricas activas no caducadas HOY para poblar el
    ''' buscador/combo de supervisión. Devuelve dos columnas: <c>id</c> y <c>cod</c>
    ''' (código + rango mínimo y máximo, formateados sin ceros decimales sobrantes).</summary>
    Public Function SqlListaVigentesSelector() As String
        ' Validity here is judged against today, not a tightening date, and rows with NULL
        ' calibration or renewal dates are included. Trailing zeros and then a bare point are
        ' stripped, so 10.50 shows as "10.5" and 20.00 as "20".
        Return "SELECT id_dinamometrica AS id, CONCAT(cod_dinamometrica, " &
               "CONVERT(CONCAT(' - ', " &
               "TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM CAST(rango_min AS CHAR))), " &
               "'-', TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM CAST(rango_max AS CHAR)))) " &
               "USING latin1) COLLATE latin1_spanish_ci) AS cod " &
               "FROM gstpr_wm_bridas_dinamometricas " &
               "WHERE f_eliminar IS NULL AND (f_calibracion IS NULL OR CURDATE() > f_calibracion) " &
               "AND (f_renovacion IS NULL OR CURDATE() < f_renovacion) " &
               "ORDER BY cod_dinamometrica;"
    End Function

    ''' <summary>Modelo mínimo de una dinamométrica candidata.</summary>
    Public NotInheritable Class DinamometricaCandidata
        Public Property IdDinamometrica As Integer
        Public Property Cod As String
    End Class

    ''' <summary>Dinamométricas activas CUBIERTAS por el par y vigentes a la fecha de apriete.</summary>
    Public Function ObtenerCandidatas(funciones As Funciones, par As Decimal, fecha As Date) As List(Of DinamometricaCandidata)
        Dim lista As New List(Of DinamometricaCandidata)
        Dim fechaFmt = fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        ' Invariant culture keeps "." as the decimal separator inside the SQL number.
        Dim parStr = par.ToString(CultureInfo.InvariantCulture)
        ' Both range ends are inclusive. Calibration must fall strictly before and renewal
        ' strictly after the tightening date, so a wrench calibrated or expiring on that very day
        ' is excluded.
        Dim sql = "SELECT id_dinamometrica, cod_dinamometrica " &
                  "FROM gstpr_wm_bridas_dinamometricas " &
                  "WHERE f_eliminar IS NULL " &
                  "AND rango_min IS NOT NULL AND rango_max IS NOT NULL " &
                  "AND rango_min <= " & parStr & " AND rango_max >= " & parStr & " " &
                  "AND f_calibracion IS NOT NULL AND '" & fechaFmt & "' > f_calibracion " &
                  "AND f_renovacion IS NOT NULL AND '" & fechaFmt & "' < f_renovacion " &
                  "ORDER BY id_dinamometrica"
        Dim dt = funciones.Consulta_datatable(sql)
        ' An empty list makes AsignarAutomatica report that no wrench is available.
        If dt Is Nothing Then Return lista
        For Each r As DataRow In dt.Rows
            lista.Add(New DinamometricaCandidata With {
                .IdDinamometrica = Convert.ToInt32(r("id_dinamometrica"), CultureInfo.InvariantCulture),
                .Cod = Convert.ToString(r("cod_dinamometrica"), CultureInfo.InvariantCulture).Trim()
            })
        Next
        Return lista
    End Function

    ''' <summary>Código de la dinamométrica con la que apretó ESTE MONTADOR este día
    ''' (la más reciente), según la caracterización de las uniones que apretó en esa fecha.</summary>
    Public Function ObtenerCodMontadorDia(funciones As Funciones, codMontador As Integer, fecha As Date) As String
        Dim fechaFmt = fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        ' "Most recent" is by creation of the characterization row, not by tightening time. Only
        ' mont_apriete1 counts as the fitter.
        Dim sql = "SELECT b.dinamometrica " &
                  "FROM gstpr_wm_datos_caracteristicas_union_bridada_generales b " &
                  "INNER JOIN gstpr_wm_datos_produccion_union p ON p.id_union = b.id_union AND p.f_eliminar IS NULL " &
                  "WHERE b.f_eliminar IS NULL AND NULLIF(TRIM(b.dinamometrica), '') IS NOT NULL " &
                  "AND p.mont_apriete1 = " & codMontador.ToString(CultureInfo.InvariantCulture) & " " &
                  "AND DATE(p.fecha_apriete) = '" & fechaFmt & "' " &
                  "ORDER BY b.f_crear DESC LIMIT 1"
        Return If(funciones.Consulta_string(sql, "dinamometrica"), "").Trim()
    End Function

    ''' <summary>Códigos ya usados ese día por OTROS montadores (para preferir una balanza libre
    ''' y repartir apretadores).</summary>
    Public Function ObtenerCodigosUsadosPorOtrosDia(funciones As Funciones, codMontador As Integer, fecha As Date) As HashSet(Of String)
        Dim usados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim fechaFmt = fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim sql = "SELECT DISTINCT p.mont_apriete1 AS id, TRIM(b.dinamometrica) AS cod " &
                  "FROM gstpr_wm_datos_caracteristicas_union_bridada_generales b " &
                  "INNER JOIN gstpr_wm_datos_produccion_union p ON p.id_union = b.id_union AND p.f_eliminar IS NULL " &
                  "WHERE b.f_eliminar IS NULL AND NULLIF(TRIM(b.dinamometrica), '') IS NOT NULL " &
                  "AND p.mont_apriete1 IS NOT NULL AND p.mont_apriete1 <> " & codMontador.ToString(CultureInfo.InvariantCulture) & " " &
                  "AND DATE(p.fecha_apriete) = '" & fechaFmt & "'"
        Dim lstrAux = funciones.consulta_lista_string(sql)
        If lstrAux Is Nothing Then Return usados
        For Each v In lstrAux
            Dim cod = If(v, "").Trim()
            ' The text after the first ")" is kept, so "(12) X" gives "X". A value ending in ")"
            ' is kept whole.
            Dim corte = cod.IndexOf(")"c)
            If corte >= 0 AndAlso corte + 1 < cod.Length Then cod = cod.Substring(corte + 1).Trim()
            If cod.Length > 0 Then usados.Add(cod)
        Next
        Return usados
    End Function

    ''' <summary>Asignación automática criteriosa para el par dado y la fecha de apriete.
    ''' Devuelve el código elegido, o "" si no hay candidata válida (en ese caso motivoFallo
    ''' se rellena con el motivo y NO se rellena la dinamométrica).
    ''' Orden de preferencia:
    ''' 1) balanza indicada por el supervisor (codPreferido),
    ''' 2) balanza propia que ya usó el montador ese día,
    ''' 3) aleatoria entre las que no utilizaron otros montadores ese día (o entre todas si no queda ninguna libre).</summary>
    Public Function AsignarAutomatica(funciones As Funciones, par As Decimal, fecha As Date,
                                      codMontador As Integer, ByRef motivoFallo As String,
                                      Optional codPreferido As String = "") As String
        ' Reset first so a successful call never returns a stale reason.
        motivoFallo = ""
        Dim candidatas = ObtenerCandidatas(funciones, par, fecha)
        If candidatas.Count = 0 Then
            motivoFallo = "No hay ninguna dinamométrica activa cuyo rango cubra el par " &
                          par.ToString(CultureInfo.InvariantCulture) & " N·m con calibración vigente a fecha " &
                          fecha.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture) & "." & vbCrLf &
                          "Revise el catálogo de dinamométricas (rango/calibración) o el par introducido. No se ha guardado."
            Return ""
        End If

        ' 1) Si el supervisor indicó balanza y es candidata válida, se usa.
        If codPreferido <> "" Then
            ' A preferred code that is not a candidate for this torque and date is ignored without
            ' notice, and selection moves on to the next rule.
            For Each c In candidatas
                If String.Equals(c.Cod, codPreferido, StringComparison.OrdinalIgnoreCase) Then Return c.Cod
            Next
        End If

        ' 2) Balanza propia del día (candidata válida) se reutiliza.
        Dim codMontador_Dia = ObtenerCodMontadorDia(funciones, codMontador, fecha)
        ' This is empty when the fitter tightened nothing that day or the stored code is blank.
        If codMontador_Dia <> "" Then
            For Each c In candidatas
                If String.Equals(c.Cod, codMontador_Dia, StringComparison.OrdinalIgnoreCase) Then Return c.Cod
            Next
        End If

        ' 3) Preferir entre las válidas, aleatoriamente, una que no hayan usado otros montadores ese día.
        Dim usados = ObtenerCodigosUsadosPorOtrosDia(funciones, codMontador, fecha)
        ' For example, with candidates A, B and C where B was used by another fitter, A or C is
        ' picked with equal chance. If all were used, the pick is among all three.
        Dim libres = candidatas.Where(Function(c) Not usados.Contains(c.Cod)).ToList()
        Dim pool = If(libres.Count > 0, libres, candidatas)
        ' The pool is never empty because an empty candidate list returned earlier, and Next(n)
        ' yields 0 to n-1.
        Return pool(Aleatorio.Next(pool.Count)).Cod
    End Function

    ''' <summary>Valida una selección manual del supervisor (por id de dinamométrica):
    ''' debe existir, no estar dada de baja, cubrir el par y estar vigente a la fecha. Si es
    ''' válida devuelve True y deja el código; si no, <paramref name="motivoFallo"/> describe
    ''' el motivo; NO se asigna.</summary>
    Public Function ValidarSeleccionManual(funciones As Funciones, idDinamometrica As Integer,
                                           par As Decimal, fecha As Date,
                                           ByRef codDinamometrica As String, ByRef motivoFallo As String) As Boolean
        ' Outputs are cleared so that codDinamometrica is only set on success.
        codDinamometrica = ""
        motivoFallo = ""

        If idDinamometrica <= 0 Then
            motivoFallo = "Seleccione una dinamométrica en el buscador (formato '(id) código')."
            Return False
        End If

        Dim sql = "SELECT cod_dinamometrica, rango_min, rango_max, f_calibracion, f_renovacion " &
                  "FROM gstpr_wm_bridas_dinamometricas " &
                  "WHERE f_eliminar IS NULL AND id_dinamometrica = " & idDinamometrica.ToString(CultureInfo.InvariantCulture)
        Dim dt = funciones.Consulta_datatable(sql)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            motivoFallo = "La dinamométrica seleccionada no existe o está dada de baja."
            Return False
        End If

        Dim r = dt.Rows(0)
        Dim cod = Convert.ToString(r("cod_dinamometrica"), CultureInfo.InvariantCulture).Trim()
        ' Failures are collected so the message lists every reason at once.
        Dim fallos As New List(Of String)

        If IsDBNull(r("rango_min")) OrElse IsDBNull(r("rango_max")) Then
            fallos.Add("no tiene rango definido")
        Else
            ' Both range ends are inclusive, matching ObtenerCandidatas.
            Dim mn = Convert.ToDecimal(r("rango_min"), CultureInfo.InvariantCulture)
            Dim mx = Convert.ToDecimal(r("rango_max"), CultureInfo.InvariantCulture)
            If par < mn OrElse par > mx Then
                fallos.Add("el par " & par.ToString(CultureInfo.InvariantCulture) & " está fuera de su rango (" &
                           mn.ToString(CultureInfo.InvariantCulture) & "-" & mx.ToString(CultureInfo.InvariantCulture) & ")")
            End If
        End If

        ' These are the same strict comparisons as ObtenerCandidatas: tightening on the
        ' calibration day fails, as does tightening on the renewal day. The time of day is
        ' ignored.
        If IsDBNull(r("f_calibracion")) OrElse fecha.Date <= Convert.ToDateTime(r("f_calibracion"), CultureInfo.InvariantCulture).Date Then
            fallos.Add("sin calibración anterior a la fecha de apriete")
        End If
        If IsDBNull(r("f_renovacion")) OrElse fecha.Date >= Convert.ToDateTime(r("f_renovacion"), CultureInfo.InvariantCulture).Date Then
            fallos.Add("calibración caducada a la fecha de apriete")
        End If

        If fallos.Count > 0 Then
            motivoFallo = "La dinamométrica " & cod & " no es válida: " & String.Join("; ", fallos) & ". No se ha guardado."
            Return False
        End If
        codDinamometrica = cod
        Return True
    End Function

End Module
