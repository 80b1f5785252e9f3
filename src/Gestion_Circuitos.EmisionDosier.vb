' Runs a one-section dossier emission for the active circuit from this form. It checks for a
' circuit and a template, asks which absence scope to include, and takes the one-shot page
' override. It then runs the emission on a pool thread, shows the resulting file name, section
' count and deduplicated warnings, and reloads the dossier config panel.
Option Strict On

Partial Public Class Gestion_Circuitos
    Inherits Form

    Private Async Function EjecutarEmisionDosierAsync(codigos As List(Of String), tipo As String) As Task
        ' Emision masiva para UNA seccion (tipo = nombre de seccion del dosier).
        Dim idCirc = CircuitoActivoId()
        ' A non-positive id is treated as no circuit selected, so nothing is built.
        If idCirc <= 0 Then
            MsgBox("Seleccione un circuito.")
            Return
        End If

        Dim eng = New CircuitoDosierCompuesto(_asunto,
                                              CInt(_auth_id),
                                              CInt(_id_cliente))
        If Not eng.TienePlantilla() Then
            MsgBox("Este cliente no tiene plantilla de dosier compuesto.")
            Return
        End If

        ' A result without a value ends the method silently, before the cursor or override are
        ' touched.
        Dim alcanceIncluirFaltas = SeleccionarAlcanceFaltasImpresion()
        If Not alcanceIncluirFaltas.HasValue Then Return
        Dim incluirFaltas = alcanceIncluirFaltas.Value
        Dim overridePagina = _overridePaginaGenerar
        ' The override is cleared before emitting, so it applies to this run only, even if the
        ' emission throws or returns Nothing.
        Me._overridePaginaGenerar = Nothing
        Cursor = Cursors.WaitCursor
        Dim res As CircuitoDosierCompuesto.Resultado = Nothing
        Try
            ' Lanzamos el trabajo pesado en un hilo del pool.
            res = Await Task.Run(Function() eng.Emitir(codigos,
                                                       tipo,
                                                       datap:=Nothing,
                                                       efectopresentacion:=0,
                                                       idcircuito:=idCirc,
                                                       incluirFaltasAcreditacion:=incluirFaltas,
                                                       overridePagina:=overridePagina))
        Finally
            ' Finally restores the cursor even when Emitir throws; the exception still reaches the
            ' caller.
            Cursor = Cursors.Default
        End Try

        If res Is Nothing Then
            MsgBox("No se pudo emitir el dosier.")
            Return
        End If

        ' Construimos el mensaje de salida en partes (cada bloque al inicio de su
        ' propia linea) para que queden agrupados y faciles de ojear.
        Dim msg As String = ""
        If res.RutaPdf <> "" Then
            ' With PdfPath "C:\out\a.pdf", 3 sections and id 12, this gives "<tipo> generado:
            ' a.pdf (3 secciones, emision #12)".
            msg = tipo & " generado: " & IO.Path.GetFileName(res.RutaPdf) & " (" & res.SeccionesOk & " secciones"
            If res.IdEmision > 0 Then
                msg &= ", emision #" & res.IdEmision
            End If
            msg &= ")"
            ' A failure to open Explorer is swallowed so the summary still appears.
            Try
                Process.Start("explorer.exe", IO.Path.GetDirectoryName(res.RutaPdf))
            Catch
            End Try
        End If
        If res.Avisos IsNot Nothing AndAlso res.Avisos.Count > 0 Then
            ' Duplicate warnings collapse to one line, after a blank line when a PDF summary
            ' precedes them.
            msg &= (If(msg <> "", vbCrLf & vbCrLf, "") &
                    String.Join(vbCrLf, res.Avisos.Distinct()))
        End If
        If msg = "" Then msg = "No se obtuvo PDF."
        MsgBox(msg)

        ' Recargamos la pantalla de configuracion de dosier
        CargarPanelDosierConfig(idCirc)
    End Function

End Class
