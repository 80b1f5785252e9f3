' Builds a flanged-joint check list workbook for one circuit, with an optional PDF. Generar
' resolves the circuit's display code and runs the query text from SqlDatos through Funciones. It
' copies the rows into a DataSet and hands them to Formatos_Excel.excel_check_list_bridas, then
' checks which output files actually exist on disk. Every outcome comes back in a Resultado: a
' path stays "" when its file was not found, Aviso carries the message, and Filas the row count.
' Outputs are named "ck_ddcc_" plus the code as cleaned by LimpiarNombre, inside one fixed folder.
Imports System.Data

''' <summary>
''' Circuito > Check list ddcc: ck_ddcc_(nomenclatura o codigo del circuito). Datos de gstpr_wm_uniones
''' cruzados con los DDCC del circuito; excel_check_list_bridas + PDF opcional.
''' </summary>
Public Class CircuitoChecklistDdccDoc

    ''' <summary>
    ''' Generar creates this folder when it is missing. File names inside it come only from the
    ''' circuit code, so repeated runs for the same circuit target the same names.
    ''' </summary>
    Private Const CarpetaSalida As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Check_list_ddcc\"

    ''' <summary>
    ''' These three values are passed unchanged to Funciones and Formatos_Excel. _asunto also
    ''' selects the SQL fragments that SqlDatos uses.
    ''' </summary>
    Private ReadOnly _asunto As Integer
    Private ReadOnly _authId As Integer
    Private ReadOnly _idCliente As Integer

    Public Sub New(asunto As Integer, authId As Integer, idCliente As Integer)
        _asunto = asunto
        _authId = authId
        _idCliente = idCliente
    End Sub

    ''' <summary>
    ''' The two early returns set only Aviso and leave Filas at 0 and both paths at "".
    ''' </summary>
    Public Function Generar(ByVal idCircuito As Integer, ByVal exportarPdf As Boolean) As Resultado
        Dim fn As New Funciones(_asunto, _authId, _idCliente)
        Dim r1 As New Resultado()

        ' A non-blank nomenclatura wins. A blank one becomes '' after TRIM, then NULL through
        ' NULLIF, so IFNULL falls back to cod_circuito. For example, nomenclatura '  ' with
        ' cod_circuito 'C-01' gives 'C-01'.
        Dim tp As String = fn.Consulta_string(
            "SELECT IFNULL(NULLIF(TRIM(c.nomenclatura),''), c.cod_circuito) AS tp " &
            "FROM gstpr_wm_circuitos c WHERE c.id_circuito = " & idCircuito, "tp")
        ' A missing circuit and a circuit whose codes are both empty are reported the same way.
        If String.IsNullOrWhiteSpace(tp) Then
            r1.Aviso = "No se ha encontrado el circuito."
            Return r1
        End If

        Dim dt As DataTable = fn.Consulta_datatable(Me.SqlDatos(idCircuito))
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            r1.Aviso = "El circuito " & tp & " no tiene uniones bridadas / DDCC para el check list."
            Return r1
        End If

        If Not IO.Directory.Exists(CarpetaSalida) Then
            IO.Directory.CreateDirectory(CarpetaSalida)
        End If
        ' Characters that are invalid in file names become underscores. For example, tp "CIR:01"
        ' gives baseName "ck_ddcc_CIR_01".
        Dim baseName As String = "ck_ddcc_" & LimpiarNombre(tp)
        ' rutaBase has no extension. It is used to look for ".xlsx" and ".pdf" files when the
        ' generator does not report a usable path.
        Dim rutaBase As String = IO.Path.Combine(CarpetaSalida, baseName)

        Dim ds As New DataSet()
        ' A DataTable can belong to only one DataSet, and Tables.Add throws if it already has one.
        ' The copy is detached, so adding it is always possible.
        ds.Tables.Add(dt.Copy())

        Dim fo As New Formatos_Excel(_asunto, _authId, _idCliente)
        Dim res As Formatos_Excel.ResultadoCheckListBridas =
            fo.excel_check_list_bridas(baseName, ds, True)

        ' Uses a new Resultado here, so r1 only ever carries the early-exit warnings.
        Dim out As New Resultado() With {.Filas = dt.Rows.Count}
        ' A path reported by the generator counts only if the file is really there. Otherwise the
        ' conventional name rutaBase.xlsx is tried.
        If Not String.IsNullOrWhiteSpace(res.RutaXlsx) AndAlso IO.File.Exists(res.RutaXlsx) Then
            out.RutaXlsx = res.RutaXlsx
        ElseIf IO.File.Exists(rutaBase & ".xlsx") Then
            out.RutaXlsx = rutaBase & ".xlsx"
        End If

        ' The PDF is looked for in a fixed order: the generator's PDF, then rutaBase.pdf, then a
        ' fresh export of the found xlsx. With no PDF and no xlsx, this block adds no warning and
        ' the final check supplies one.
        If exportarPdf Then
            If Not String.IsNullOrWhiteSpace(res.RutaPdf) AndAlso IO.File.Exists(res.RutaPdf) Then
                out.RutaPdf = res.RutaPdf
            ElseIf IO.File.Exists(rutaBase & ".pdf") Then
                out.RutaPdf = rutaBase & ".pdf"
            ElseIf out.RutaXlsx <> "" Then
                ' The exported file takes an "_exp" suffix, so its name differs from rutaBase.pdf.
                Dim pdfExp As String = IO.Path.Combine(CarpetaSalida, baseName & "_exp.pdf")
                If DocumentoPdf.Exportar(out.RutaXlsx, pdfExp) Then
                    out.RutaPdf = pdfExp
                Else
                    out.Aviso = "El xlsx esta generado, pero no se pudo exportar a PDF."
                End If
            End If
        End If

        ' This fires only when neither file exists. It keeps an earlier export warning instead of
        ' overwriting it. When the xlsx exists and no PDF was requested, Aviso stays "".
        If out.RutaXlsx = "" AndAlso out.RutaPdf = "" Then
            out.Aviso = If(String.IsNullOrWhiteSpace(out.Aviso), "No se pudo generar el check list DDCC.", out.Aviso)
        End If
        Return out
    End Function

    ''' <summary>
    ''' Uniones bridadas del circuito + uniones de los DDCC asociados en DodoM_circuitos_ddcc.
    ''' </summary>
    Public Function SqlDatos(ByVal idCircuito As Integer) As String
        ' These fragments vary with _asunto. The alias "trm" passed to all three must match,
        ' because the column, the filter and the tramo join refer to the same table alias.
        Dim colId As String = CircuitoSpoolAsignacion.SqlColIdCircuitoUnion(_asunto, "trm")
        Dim filtroT As String = CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito("@id_circuito", _asunto, "trm")
        Dim joinU As String = CircuitoSpoolAsignacion.SqlPrefijoTramoUnion(_asunto, "trm")
        ' The SELECT list reads alias pa, and so does the later join on pa.id_diametro_perno. The
        ' query defines no pa itself, so it comes from this fragment, which is inserted ahead of
        ' that join. Several output columns are constant '' values, so every row has those columns
        ' but they hold no data.
        Dim joinAp As String = BridasParAprieteConsultas.SqlJoinParAprieteUnion(_asunto)

        ' @id_circuito is a MySQL session variable set by the first statement and read by both
        ' branches and the outer WHERE. With MySqlConnector this needs AllowUserVariables in the
        ' connection, or it is read as an undefined parameter. UNION drops (circuit, joint) pairs
        ' found by both the flanged-joint branch and the DDCC branch. A DDCC with no data rows
        ' contributes no row. GROUP BY u1.id_union collapses rows multiplied by the DDCC
        ' and date joins into one per joint; other columns come from any one grouped row. Joints
        ' in a DDCC show "cod_circ_ddcc - cod_isometrico". Diameters get a leading quote ('2).
        ' Isometrics containing "disco" sort first, then all sort case-insensitively.
        Return _
"SET @id_circuito = " & idCircuito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ";" & vbCrLf &
"SELECT *" & vbCrLf &
"FROM (" & vbCrLf &
"  SELECT " & vbCrLf &
"    CONVERT(u.cod_union USING latin1) AS cod_union," & vbCrLf &
"    IF(dd.id_ddcc_datos IS NOT NULL," & vbCrLf &
"       CONCAT(CONVERT(dc.cod_circ_ddcc USING latin1), CONVERT(' - ' USING latin1), CONVERT(i.cod_isometrico USING latin1))," & vbCrLf &
"       CONVERT(i.cod_isometrico USING latin1)) AS cod_isometrico," & vbCrLf &
"    CONCAT('''', dm.diametro_pulgadas) AS diametro," & vbCrLf &
"    rt.rating," & vbCrLf &
"    CONCAT('''', dp.diametro_pulgadas) AS diametro_perno," & vbCrLf &
"    '' AS long_perno," & vbCrLf &
"    e.calidad_perno," & vbCrLf &
"    pa.n_pernos," & vbCrLf &
"    tj.nombre_corto," & vbCrLf &
"    cb.material_base," & vbCrLf &
"    '' AS Dist_Bridas," & vbCrLf &
"    '' AS Alineacion," & vbCrLf &
"    '' AS Paralelismo," & vbCrLf &
"    '' AS Est_Asiento_Junta," & vbCrLf &
"    '' AS Limp_lubr," & vbCrLf &
"    '' AS Superf_Contacto_Tuerca," & vbCrLf &
"    '' AS Metodo," & vbCrLf &
"    '' AS Herramienta," & vbCrLf &
"    pa.par_30," & vbCrLf &
"    pa.par_70," & vbCrLf &
"    pa.par_100," & vbCrLf &
"    b.par_apriete," & vbCrLf &
"    '' AS verif_campo," & vbCrLf &
"    '' AS notas," & vbCrLf &
"    i.id_isometrico," & vbCrLf &
"    u.id_union," & vbCrLf &
"    f.f_etapa AS f_chkl," & vbCrLf &
"    CONVERT(c.cod_circuito USING latin1) AS tie_in," & vbCrLf &
"    ud.n_unidad" & vbCrLf &
"  FROM (SELECT " & colId & " AS id_circuito, u.id_union FROM gstpr_wm_uniones AS u " & vbCrLf &
"      " & joinU & vbCrLf &
"      INNER JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales AS b" & vbCrLf &
"      ON b.id_union = u.id_union AND b.f_eliminar IS NULL" & vbCrLf &
"      WHERE u.f_eliminar IS NULL AND " & filtroT & vbCrLf &
"      UNION" & vbCrLf &
"      SELECT DISTINCT d.id_circuito, dd.id_union" & vbCrLf &
"      FROM DodoM_circuitos_ddcc AS d" & vbCrLf &
"      LEFT JOIN DodoM_circuitos_ddcc_datos AS dd ON dd.id_circ_ddcc = d.id_circ_ddcc AND dd.f_eliminar IS NULL" & vbCrLf &
"      WHERE d.f_eliminar IS NULL AND d.id_circuito = @id_circuito AND dd.id_union IS NOT NULL) AS u1" & vbCrLf &
"  LEFT JOIN gstpr_wm_uniones AS u ON u.id_union = u1.id_union AND u.f_eliminar IS NULL" & vbCrLf &
"  LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL" & vbCrLf &
"  LEFT JOIN gstpr_wm_circuitos AS c ON c.id_circuito = u1.id_circuito AND c.f_eliminar IS NULL" & vbCrLf &
"  LEFT JOIN DodoM_circuitos_ddcc_datos AS dd ON dd.id_union = u.id_union AND dd.f_eliminar IS NULL" & vbCrLf &
"  LEFT JOIN DodoM_circuitos_ddcc AS dc ON dc.id_circ_ddcc = dd.id_circ_ddcc AND dc.f_eliminar IS NULL" & vbCrLf &
"  LEFT JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales AS b" & vbCrLf &
"      ON b.id_union = u.id_union AND b.f_eliminar IS NULL" & vbCrLf &
"  LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales AS g " & vbCrLf &
"      ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
"     AND g.tipo_union IN (10,13,31)" & vbCrLf &
"  " & joinAp & vbCrLf &
"  LEFT JOIN DodoM_chkl_check_list_bridas AS ck " & vbCrLf &
"      ON ck.id_check_list_bridas = b.id_check_list_bridas AND ck.f_eliminar IS NULL" & vbCrLf &
"  LEFT JOIN gstpr_wm_uniones_especificacion AS e ON e.id_especificacion = g.cod_especificacion" & vbCrLf &
"  LEFT JOIN gstpr_iso_diametros AS dm ON dm.id_diametro = g.diametro" & vbCrLf &
"  LEFT JOIN gstpr_iso_rating AS rt ON rt.id_rating = g.rating" & vbCrLf &
"  LEFT JOIN gstpr_iso_material AS mt ON mt.id_material = g.material" & vbCrLf &
"  LEFT JOIN gstpr_calidad_material_base AS cb ON cb.id_material_base = mt.material_junta" & vbCrLf &
"  LEFT JOIN gstpr_wm_bridas_series AS sr ON sr.id_serie = b.id_serie" & vbCrLf &
"  LEFT JOIN gstpr_wm_bridas_tipos_juntas AS tj ON tj.id_tipo_junta = b.id_tipo_junta" & vbCrLf &
"  LEFT JOIN gstpr_iso_diametros AS dp ON dp.id_diametro = pa.id_diametro_perno" & vbCrLf &
"  LEFT JOIN DodoM_norravex_contrato_unidad AS cu ON cu.id_contrato_unidad = i.id_contrato_unidad" & vbCrLf &
"  LEFT JOIN DodoM_norravex_unidad AS ud ON ud.id_unidad = cu.id_unidad" & vbCrLf &
"  LEFT JOIN DodoM_circuitos_fechas_datos AS f ON f.id_circuito = c.id_circuito AND f.f_eliminar IS NULL" & vbCrLf &
"  WHERE c.id_circuito = @id_circuito OR dc.id_circuito = @id_circuito" & vbCrLf &
"  GROUP BY u1.id_union" & vbCrLf &
") AS t" & vbCrLf &
"ORDER BY" & vbCrLf &
"  CASE WHEN LOWER(t.cod_isometrico) LIKE '%disco%' THEN 0 ELSE 1 END," & vbCrLf &
"  LOWER(t.cod_isometrico)"
    End Function

    ''' <summary>
    ''' A null input becomes "" and is trimmed. Then every character reported invalid by
    ''' Path.GetInvalidFileNameChars is replaced with "_". The string's length never changes apart
    ''' from the trim.
    ''' </summary>
    Private Shared Function LimpiarNombre(ByVal texto As String) As String
        Dim s As String = (If(texto, "")).Trim()
        For Each c As Char In IO.Path.GetInvalidFileNameChars()
            s = s.Replace(c, "_"c)
        Next
        Return s
    End Function

    ''' <summary>
    ''' The string properties default to "", so Generar and its callers test for "" rather than
    ''' Nothing. Filas is 0 unless rows were found.
    ''' </summary>
    Public Class Resultado
        Public Property RutaXlsx As String = ""
        Public Property RutaPdf As String = ""
        Public Property Filas As Integer
        Public Property Aviso As String = ""
    End Class

End Class
