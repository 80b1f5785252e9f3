' Nested helper classes that the Gestion_Circuitos form uses to run queries without a warning,
' load a selected circuit's header and tabs, label exported files, generate composite dossiers and
' drive small modal choice dialogs. Most of them carry public fields that the caller assigns after
' construction, and their methods pass those fields on to form routines or to Funciones. The
' header load reads the code, ficha and alcance for one circuit, sets the circuit label, caches
' the ficha and then loads the summary. The dialog helpers write the user's choice into a shared
' selection object, set DialogResult and close the form, so the caller reads the choice once
' ShowDialog returns.
Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class ConsultaTablaSinAviso
        ''' <summary>
        ''' These four fields must be set before LeerTabla, which passes asunto, auth_id and
        ''' id_cliente to the Funciones constructor and runs sql.
        ''' </summary>
        Public asunto As Integer
        Public auth_id As String
        Public id_cliente As String
        Public sql As String

        ''' <summary>
        ''' Builds a new Funciones on every call and runs sql through Consulta_datatable_sin_aviso
        ''' with 60 as the second argument, so no connection state is kept between calls.
        ''' </summary>
        Friend Function LeerTabla() As DataTable
            Dim funcionesConsulta As New Funciones(asunto, auth_id, id_cliente)
            Return funcionesConsulta.Consulta_datatable_sin_aviso(sql, 60)
        End Function

    End Class

    ''' <summary>
    ''' idCircuito and formulario must be set before CargarCabecera, which fills codCircuito, ficha
    ''' and alcance.
    ''' </summary>
    Friend NotInheritable Class CabeceraCircuito
        Public idCircuito As Integer
        Public codCircuito As String
        Public ficha As DataTable
        Public alcance As DataTable
        Public formulario As Gestion_Circuitos

        Public Sub New()
        End Sub

        Friend Sub CargarCabecera()
            ' The lookup returns a tuple: Item1 is the circuit code, Item2 the ficha table and
            ' Item3 the alcance table.
            Dim referencia = formulario.LeerReferenciaFichaAlcance(idCircuito)
            codCircuito = referencia.Item1
            ficha = referencia.Item2
            alcance = referencia.Item3
            ' An empty or whitespace-only code shows "Sin circuito seleccionado". A code such as
            ' "C-07" shows "Circuito C-07".
            If String.IsNullOrWhiteSpace(codCircuito) Then
                formulario.lb_circuito.Text = "Sin circuito seleccionado"
            Else
                formulario.lb_circuito.Text = "Circuito " & codCircuito
            End If
            ' The cache is written before the summary load, which receives the same ficha table.
            formulario.GuardarCacheFichaUnificada(idCircuito, ficha)
            formulario.CargarResumenCircuito(idCircuito, codCircuito, ficha, alcance, True, 250)
        End Sub
    End Class

    ''' <summary>
    ''' Each method sends idCircuito to the form routine for one tab. Nothing here enforces an order
    ''' between tabs, and formulario must be set first.
    ''' </summary>
    Friend NotInheritable Class CargaPestanasCircuito
        Public idCircuito As Integer
        Public formulario As Gestion_Circuitos

        Public Sub New()
        End Sub

        Friend Sub CargarAlias()
            formulario.datos_circuitos_individuales_alias(idCircuito)
        End Sub
        Friend Sub CargarFechas()
            formulario.datos_circuitos_individuales_fechas(idCircuito)
        End Sub
        Friend Sub CargarPruebas()
            formulario.datos_circuitos_individuales_pruebas(idCircuito)
        End Sub
        Friend Sub CargarDocumentos()
            formulario.datos_circuitos_individuales_documentos(idCircuito)
        End Sub
        Friend Sub CargarIsometricos()
            formulario.RefrescarIsometricosDelCircuito(idCircuito)
        End Sub
        Friend Sub CargarFaltas()
            formulario.datos_circuitos_individuales_faltas(idCircuito)
        End Sub
        Friend Sub CargarDdcc()
            formulario.RefrescarPestanaDdcc(idCircuito)
        End Sub
        Friend Sub CargarConfigDosier()
            formulario.CargarPanelDosierConfig(idCircuito)
        End Sub
    End Class

    ''' <summary>
    ''' Each method runs its form routine synchronously on the calling thread before the first
    ''' Await. Task.Yield then hands control back to the caller, and the rest of the method
    ''' continues later on the caller's context.
    ''' </summary>
    Friend NotInheritable Class CargaAsincronaPestanasCircuito
        Public idCircuito As Integer
        Public formulario As Gestion_Circuitos

        Public Sub New()
        End Sub

        Friend Async Function CargarAliasAsync() As Task
            formulario.datos_circuitos_individuales_alias(idCircuito)
            Await Task.Yield()
        End Function
        Friend Async Function CargarFechasAsync() As Task
            formulario.datos_circuitos_individuales_fechas(idCircuito)
            Await Task.Yield()
        End Function
        Friend Async Function CargarPruebasAsync() As Task
            formulario.datos_circuitos_individuales_pruebas(idCircuito)
            Await Task.Yield()
        End Function
        Friend Async Function CargarDocumentosAsync() As Task
            formulario.datos_circuitos_individuales_documentos(idCircuito)
            Await Task.Yield()
        End Function
        Friend Async Function CargarIsometricosAsync() As Task
            formulario.RefrescarIsometricosDelCircuito(idCircuito)
            Await Task.Yield()
        End Function
        Friend Async Function CargarFaltasAsync() As Task
            formulario.datos_circuitos_individuales_faltas(idCircuito)
            Await Task.Yield()
        End Function
        Friend Async Function CargarDdccAsync() As Task
            formulario.RefrescarPestanaDdcc(idCircuito)
            Await Task.Yield()
        End Function

        Friend Async Function CargarConfigDosierAsync() As Task
            formulario.CargarPanelDosierConfig(idCircuito)
            Await Task.Yield()
        End Function

    End Class

    Friend NotInheritable Class FicheroExportado
        Public conXlsx As Boolean
        Public conPdf As Boolean

        ''' <summary>
        ''' Passing Nothing leaves both flags False, so NombreConExtensiones then returns the bare
        ''' file name.
        ''' </summary>
        Public Sub New(other As FicheroExportado)
            If other IsNot Nothing Then
                conXlsx = other.conXlsx
                conPdf = other.conPdf
            End If
        End Sub

        Friend Function NombreConExtensiones(ruta As String) As String
            ' Example: ruta "out\dosier" with conXlsx True and conPdf False gives "dosier .xlsx".
            ' Each suffix keeps its leading space.
            Return IO.Path.GetFileName(ruta) & If(conXlsx, " .xlsx", "") & If(conPdf, " .pdf", "")
        End Function
    End Class

    Friend NotInheritable Class GeneracionDosierCompuesto
        Public generador As CircuitoDosierCompuesto
        Public soloClienteFaltas As Boolean

        ''' <summary>
        ''' Copies both fields from other. Passing Nothing leaves generador as Nothing and
        ''' soloClienteFaltas False.
        ''' </summary>
        Public Sub New(other As GeneracionDosierCompuesto)
            If other IsNot Nothing Then
                generador = other.generador
                soloClienteFaltas = other.soloClienteFaltas
            End If
        End Sub
    End Class

    Friend NotInheritable Class DosierCompuestoCircuito
        Public idCircuito As Integer
        Public generacion As Gestion_Circuitos.GeneracionDosierCompuesto

        ''' <summary>
        ''' Only idCircuito is copied; generacion has to be assigned before GenerarDosier is called.
        ''' </summary>
        Public Sub New(other As DosierCompuestoCircuito)
            If other IsNot Nothing Then
                idCircuito = other.idCircuito
            End If
        End Sub

        ''' <summary>
        ''' Needs generacion and generacion.generador set, or this throws NullReferenceException.
        ''' </summary>
        Friend Function GenerarDosier() As CircuitoDosierCompuesto.Resultado
            ' soloClienteFaltas is passed through unchanged as the second argument of Generar.
            Return generacion.generador.Generar(idCircuito, generacion.soloClienteFaltas)
        End Function
        Friend Function FormatearAviso(aviso As String) As String
            ' Example: idCircuito = 12 and aviso = "sin datos" gives "Circuito 12: sin datos".
            Return "Circuito " & idCircuito & ": " & aviso
        End Function
    End Class

    Friend NotInheritable Class SeleccionAlcanceFaltas
        ''' <summary>
        ''' Nothing means the dialog was cancelled. True means the client radio button was checked
        ''' on accept, and False means it was not.
        ''' </summary>
        Public resultado As Boolean?

        Public Sub New()
        End Sub
    End Class

    Friend NotInheritable Class AceptacionAlcanceFaltas
        Public rbCliente As RadioButton
        Public dialogo As Gestion_Circuitos.DialogoAlcanceFaltas

        Public Sub New()
        End Sub

        Friend Sub AlPulsarAceptar(sender As Object, e As EventArgs)
            Aceptar()
        End Sub
        Friend Sub Aceptar()
            ' The choice is stored before the dialog closes, so it is already in place when the
            ' caller's ShowDialog returns. dialogo and its seleccion must both be set.
            dialogo.seleccion.resultado = rbCliente.Checked
            dialogo.dlg.DialogResult = DialogResult.OK
            dialogo.dlg.Close()
        End Sub

    End Class

    ''' <summary>
    ''' dlg and seleccion are shared with AceptacionAlcanceFaltas, which reaches them through its
    ''' dialogo field.
    ''' </summary>
    Friend NotInheritable Class DialogoAlcanceFaltas
        Public dlg As Form
        Public seleccion As Gestion_Circuitos.SeleccionAlcanceFaltas

        Public Sub New()
        End Sub

        Friend Sub AlPulsarCancelar(sender As Object, e As EventArgs)
            Cancelar()
        End Sub
        Friend Sub Cancelar()
            ' Resetting to Nothing keeps an earlier acceptance from being reported after a cancel.
            seleccion.resultado = Nothing
            dlg.DialogResult = DialogResult.Cancel
            dlg.Close()
        End Sub

    End Class

    Friend NotInheritable Class EleccionOpcion
        Public opcion As String

        ''' <summary>
        ''' Passing Nothing leaves opcion as Nothing.
        ''' </summary>
        Public Sub New(other As EleccionOpcion)
            If other IsNot Nothing Then
                opcion = other.opcion
            End If
        End Sub
    End Class

    Friend NotInheritable Class DialogoOpciones
        Public dlg As System.Windows.Forms.Form
        Public eleccion As Gestion_Circuitos.EleccionOpcion
        Public manejadorOpcion As EventHandler

        ''' <summary>
        ''' Only dlg is copied; eleccion and manejadorOpcion stay unset until assigned.
        ''' </summary>
        Public Sub New(other As DialogoOpciones)
            If other IsNot Nothing Then
                dlg = other.dlg
            End If
        End Sub

        Friend Sub AlPulsarOpcion(sender As Object, e As EventArgs)
            ' sender must be a Button whose Tag is not Nothing, or the cast or ToString throws.
            ' The text of the Tag becomes the chosen option, and eleccion must already be
            ' assigned.
            eleccion.opcion = DirectCast(sender, Button).Tag.ToString()
            dlg.DialogResult = DialogResult.OK
            dlg.Close()
        End Sub
    End Class

    Partial Friend NotInheritable Class GeneracionDosierCalidad
        Public func As Funciones
        Public innerJoinUnionesSpool As String
        Public nombreDocumento As String
        Public formulario As Gestion_Circuitos

        ''' <summary>
        ''' Copies func, innerJoinUnionesSpool and nombreDocumento but not formulario, which stays
        ''' Nothing until assigned.
        ''' </summary>
        Public Sub New(other As GeneracionDosierCalidad)
            If other IsNot Nothing Then
                func = other.func
                innerJoinUnionesSpool = other.innerJoinUnionesSpool
                nombreDocumento = other.nombreDocumento
            End If
        End Sub
    End Class

End Class
