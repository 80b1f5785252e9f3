Imports System.Globalization

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class aqc

        Public lqw As TextBox

        Public lqx As ComboBox

        Public lqy As DataView

        Public lqz As Action

        Friend Sub lra()

            Dim filterParts As New List(Of String)()

            ' Single quotes are doubled so the typed text stays inside the quoted literal of the
            ' filter expression.
            Dim codigoText As String = Funciones.EscaparComodinesLike(If(lqw.Text, "").Trim().Replace("'", "''"))

            If codigoText.Length > 0 Then

                ' The % on both sides makes this a substring match anywhere in the file name.
                filterParts.Add("fichero LIKE '%" & codigoText & "%'")

            End If

            Dim tipoSel As String = If(lqx.SelectedItem, "(Todos)").ToString()

            If Not String.Equals(tipoSel, "(Todos)", StringComparison.OrdinalIgnoreCase) Then

                filterParts.Add("tipo_fichero = '" & tipoSel.Replace("'", "''") & "'")

            End If

            ' With no parts the filter is an empty string, which shows every row.
            lqy.RowFilter = String.Join(" AND ", filterParts)

        End Sub

        Friend Sub lrb(senderObj As Object, eArgs As EventArgs)

            lqz.Invoke()

        End Sub

        Friend Sub lrc(senderObj As Object, eArgs As EventArgs)

            lqz.Invoke()

        End Sub

    End Class

    Friend NotInheritable Class aqd

        Public lrd As Form

        Friend Sub lre(senderObj As Object, eArgs As DataGridViewCellEventArgs)

            ' DialogResult is set before Close so the caller of ShowDialog sees OK.
            lrd.DialogResult = DialogResult.OK

            lrd.Close()

        End Sub

    End Class

    Friend NotInheritable Class aqe

        Public lrf As Long

        Public lrg As LorneRel_ResumenImportacionForm

        Friend Function lrh() As Boolean

            ' Messages from this step go to the phase 2 log through AgregarLogFase2.
            Return lrg._imp.EjecutarControlIdsInsertMaestrosPorAsunto(lrf, False, Nothing, New Action(Of String)(AddressOf lrg.AgregarLogFase2))

        End Function

    End Class

    Friend NotInheritable Class aqf

        Public lri As Long

        Public lrj As LorneRel_ResumenImportacionForm

        Friend Function lrk() As List(Of DataTable)

            Return lrj.EjecutarComparacionEnvioCliente(lri)

        End Function

    End Class

    Friend NotInheritable Class aqg

        Public lrl As DateTime

        Public lrm As Boolean

        Public lrn As DateTime

        Public lro As LorneRel_ResumenImportacionForm

        Private Function lrp() As ProduccionClientePorFechaResult

            ' This differs from lrq only in the second argument passed, False here and True there.
            Return lro.EjecutarDatasetProduccionClientePorFecha(lrl, False, False, lrm, lrn)

        End Function

        Private Function lrq() As ProduccionClientePorFechaResult

            Return lro.EjecutarDatasetProduccionClientePorFecha(lrl, True, False, lrm, lrn)

        End Function

    End Class

    Friend NotInheritable Class aqh

        Public lrr As String

        Friend Function lrs() As List(Of DataTable)

            Return LorneRel_ResumenImportacionForm.EjecutarSqlMultiplesResultados(lrr)

        End Function

    End Class

    Friend NotInheritable Class aqi

        Public lrt As TextBox

        Public lru As DateTimePicker

        Public lrv As DateTimePicker

        Public lrw As DataView

        Public lrx As Action

        Friend Sub lry()

            Dim filterParts As New List(Of String)()

            Dim codigoText As String = Funciones.EscaparComodinesLike(If(lrt.Text, "").Trim().Replace("'", "''"))

            If codigoText.Length > 0 Then

                filterParts.Add("fichero LIKE '%" & codigoText & "%'")

            End If

            ' An unchecked picker adds no bound, so each end of the range can be left open on its
            ' own.
            If lru.Checked Then

                ' DataColumn expressions need date literals between # in month/day/year form, so
                ' the format is fixed with the invariant culture whatever the user's locale.
                filterParts.Add("fecha >= #" & lru.Value.Date.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "#")

            End If

            If lrv.Checked Then

                ' The bound is the day after the picked date, compared with <. This keeps every
                ' time on the last day, so picking the 5th filters on fecha < the 6th.
                filterParts.Add("fecha < #" & lrv.Value.Date.AddDays(1).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "#")

            End If

            lrw.RowFilter = String.Join(" AND ", filterParts)

        End Sub

        Friend Sub lrz(senderObj As Object, eArgs As EventArgs)

            lrx.Invoke()

        End Sub

        Friend Sub lsa(senderObj As Object, eArgs As EventArgs)

            lrx.Invoke()

        End Sub

        Friend Sub lsb(senderObj As Object, eArgs As EventArgs)

            lrx.Invoke()

        End Sub

        Friend Sub lsc(senderObj As Object, eArgs As EventArgs)

            lrx.Invoke()

        End Sub

        Friend Sub lsd(senderObj As Object, eArgs As EventArgs)

            lrx.Invoke()

        End Sub

    End Class

    Friend NotInheritable Class aqj

        Public lse As Form

        Friend Sub lsf(senderObj As Object, eArgs As DataGridViewCellEventArgs)

            ' DialogResult is set before Close so the caller of ShowDialog sees OK.
            lse.DialogResult = DialogResult.OK

            lse.Close()

        End Sub

    End Class

    Friend NotInheritable Class aqk

        Public lsg As DataTable

        Public lsh As Long

        Public lsi As DataTable

        Public lsj As LorneRel_ResumenImportacionForm

        Public lsk As Func(Of Boolean)

        Friend Sub lsl()

            Dim importador As importacion_datos_cliente = lsj._imp

            Dim consulta As Func(Of Boolean)

            If lsk IsNot Nothing Then

                consulta = lsk

            Else

                ' The query is built once and kept in lsk, so later calls reuse the same delegate
                ' and refill lsg and lsi.
                lsk = Function()
                          lsg = lsj._imp.ObtenerResumenConciliacionPorIsometrico(lsh, Nothing)
                          ' The detail is loaded only when the summary left no error. Otherwise
                          ' lsi keeps whatever it held before.
                          If String.IsNullOrWhiteSpace(lsj._imp.UltimoError) Then
                              lsi = lsj._imp.ObtenerDetalleConciliacionControlIds(lsh, Nothing)
                          End If
                          ' This always returns True, so success must be judged from UltimoError
                          ' and the filled tables, not from the result.
                          Return True
                      End Function

                consulta = lsk

            End If

            importador.EjecutarConAutoCierreSuspendido(Of Boolean)(consulta)

        End Sub

    End Class

    Friend NotInheritable Class aql

        Public lsn As DataGridView

        Public lso As DataGridView

        Public lsp As DataView

        Public Sub New(arg0 As aql)
            If arg0 IsNot Nothing Then
                lsn = arg0.lsn
                lso = arg0.lso
                lsp = arg0.lsp
            End If
        End Sub

        Friend Sub lsq(senderObj As Object, eArgs As DataGridViewRowPrePaintEventArgs)

            ' The bounds check skips prepaint calls whose index is outside the grid's current
            ' rows, such as the header row at -1.
            If eArgs.RowIndex >= 0 AndAlso eArgs.RowIndex < lsn.Rows.Count Then

                Dim row As DataGridViewRow = lsn.Rows(eArgs.RowIndex)

                Dim rowView As DataRowView = TryCast(row.DataBoundItem, DataRowView)

                If rowView IsNot Nothing Then

                    Dim totalFilas As Integer = 0

                    Dim sinNinguno As Integer = 0

                    If rowView.Row.Table.Columns.Contains("total_filas") AndAlso Not rowView.Row.IsNull("total_filas") Then

                        totalFilas = Convert.ToInt32(rowView.Row("total_filas"), CultureInfo.InvariantCulture)

                    End If

                    If rowView.Row.Table.Columns.Contains("sin_ninguno") AndAlso Not rowView.Row.IsNull("sin_ninguno") Then

                        sinNinguno = Convert.ToInt32(rowView.Row("sin_ninguno"), CultureInfo.InvariantCulture)

                    End If

                    ' Green only when there are rows and none is counted in sin_ninguno. A missing
                    ' or null column counts as 0, so a row with no total_filas always ends up red.
                    If totalFilas > 0 AndAlso sinNinguno = 0 Then

                        row.DefaultCellStyle.BackColor = Color.FromArgb(220, 245, 225)

                    Else

                        ' Amber when at least one row matched and some did not. For example,
                        ' total_filas 10 with sin_ninguno 3 is amber, while 10 with 10 is red.
                        If totalFilas > 0 AndAlso sinNinguno < totalFilas Then

                            row.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 214)

                        Else

                            row.DefaultCellStyle.BackColor = Color.FromArgb(255, 228, 228)

                        End If

                    End If

                End If

            End If

        End Sub

        Friend Sub lsr(senderObj As Object, eArgs As DataGridViewRowPrePaintEventArgs)

            If eArgs.RowIndex >= 0 AndAlso eArgs.RowIndex < lso.Rows.Count Then

                Dim row As DataGridViewRow = lso.Rows(eArgs.RowIndex)

                Dim rowView As DataRowView = TryCast(row.DataBoundItem, DataRowView)

                If rowView IsNot Nothing Then

                    Dim okIso As Boolean = False

                    Dim okTramo As Boolean = False

                    Dim okUnion As Boolean = False

                    If rowView.Row.Table.Columns.Contains("ok_isometrico") AndAlso Not rowView.Row.IsNull("ok_isometrico") Then

                        okIso = Convert.ToInt32(rowView.Row("ok_isometrico"), CultureInfo.InvariantCulture) <> 0

                    End If

                    If rowView.Row.Table.Columns.Contains("ok_tramo") AndAlso Not rowView.Row.IsNull("ok_tramo") Then

                        okTramo = Convert.ToInt32(rowView.Row("ok_tramo"), CultureInfo.InvariantCulture) <> 0

                    End If

                    If rowView.Row.Table.Columns.Contains("ok_union") AndAlso Not rowView.Row.IsNull("ok_union") Then

                        okUnion = Convert.ToInt32(rowView.Row("ok_union"), CultureInfo.InvariantCulture) <> 0

                    End If

                    ' The score counts passed checks from 0 to 3. A missing or null flag counts as
                    ' failed, so 3 means isometric, tramo and union all passed.
                    Dim scoreCapas As Integer =
                        (If(okIso, 1, 0)) +
                        (If(okTramo, 1, 0)) +
                        (If(okUnion, 1, 0))

                    If scoreCapas = 3 Then

                        row.DefaultCellStyle.BackColor = Color.FromArgb(220, 245, 225)

                    Else

                        If scoreCapas > 0 Then

                            row.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 214)

                        Else

                            row.DefaultCellStyle.BackColor = Color.FromArgb(255, 228, 228)

                        End If

                    End If

                End If

            End If

        End Sub

        Friend Sub lss(a0 As Object, a1 As EventArgs)

            Me.lsu()

        End Sub

        Friend Sub lsu()

            ' With nothing selected the detail view drops its filter and shows every row.
            If lsn.SelectedRows Is Nothing OrElse lsn.SelectedRows.Count = 0 Then

                lsp.RowFilter = ""

                Return

            End If

            Dim selectedRowView As DataRowView = TryCast(lsn.SelectedRows(0).DataBoundItem, DataRowView)

            If selectedRowView Is Nothing Then

                lsp.RowFilter = ""

                Return

            End If

            ' A summary row with a null id shows only detail rows whose id is also null, since "=
            ' value" cannot match null.
            If selectedRowView.Row.IsNull("id_isometrico") Then

                lsp.RowFilter = "id_isometrico IS NULL"

                Return

            End If

            Dim idIsometrico As Long = Convert.ToInt64(selectedRowView.Row("id_isometrico"), CultureInfo.InvariantCulture)

            ' The invariant culture keeps group separators out of the numeric literal in the
            ' expression.
            lsp.RowFilter = "id_isometrico = " & idIsometrico.ToString(CultureInfo.InvariantCulture)

        End Sub

    End Class

    Friend NotInheritable Class aqm

        Public lsv As String

        Public lsw As LorneRel_ResumenImportacionForm

        Public Sub New(arg0 As aqm)
            If arg0 IsNot Nothing Then
                lsv = arg0.lsv
            End If
        End Sub

    End Class

    Friend NotInheritable Class aqn

        Public lsx As IProgress(Of LorneRelProgresoFilas)

        Public lsy As aqm

        Public Sub New(arg0 As aqn)
            If arg0 IsNot Nothing Then
                lsx = arg0.lsx
            End If
        End Sub

        Private Function lsz() As ResultadoFase1SegundoPlano

            ' The checkbox is read when the function runs, not when the closure was built.
            Return Me.lsy.lsw.EjecutarFase1EnSegundoPlano(Me.lsy.lsv, Me.lsy.lsw.chkLimpiarDesglose.Checked, Me.lsx)

        End Function

        Private Function lta() As ResultadoFase2SegundoPlano

            Return Me.lsy.lsw.EjecutarAnalisisFase2EnSegundoPlano(Me.lsx)

        End Function

    End Class

    Friend NotInheritable Class aqo

        Public ltb As String

        Public ltc As LorneRel_ResumenImportacionForm

    End Class

    Friend NotInheritable Class aqp

        Public ltd As IProgress(Of LorneRelProgresoFilas)

        Public lte As aqo

        Private Function ltf() As ResultadoFase1SegundoPlano

            Return Me.lte.ltc.EjecutarFase1EnSegundoPlano(Me.lte.ltb, Me.lte.ltc.chkLimpiarDesglose.Checked, Me.ltd)

        End Function

        Private Function ltg() As ResultadoFase1SegundoPlano

            Return Me.lte.ltc.EjecutarFase1ExcelEnSegundoPlano(Me.lte.ltb, Me.lte.ltc.chkLimpiarDesglose.Checked, Me.ltd)

        End Function

        Private Function lth() As ResultadoFase2SegundoPlano

            Return Me.lte.ltc.EjecutarAnalisisFase2EnSegundoPlano(Me.ltd)

        End Function

    End Class

    Friend NotInheritable Class aqq

        Public lti As String

        Public ltj As Boolean

        Public ltk As Progress(Of String)

        Public ltl As IProgress(Of LorneRelProgresoFilas)

        Public ltm As LorneRel_ResumenImportacionForm

        Friend Function ltn() As LorneRelCompaneroCargaResultado

            ' The file type code is read from the importer at call time, not stored in the
            ' closure.
            Return Me.ltm._imp.ProcesarExcelComoFicheroImportacion(Me.lti, Me.ltm._imp.CodTipoFicheroImportacion, Me.ltj, Me.ltk, Me.ltl)

        End Function

    End Class

    Friend NotInheritable Class aqr

        Public lto As IProgress(Of LorneRelProgresoFilas)

        Public ltp As LorneRel_ResumenImportacionForm

        Private Function ltq() As ResultadoFase2SegundoPlano

            Return Me.ltp.EjecutarAnalisisFase2EnSegundoPlanoCore(Me.lto)

        End Function

    End Class

    Partial Friend NotInheritable Class aqs

        Public ltr As String

        Public lts As DataGridView

        Public ltt As Label

        Public ltu As Action(Of String)

        Public ltv As Button

        Public ltw As Boolean

        Public ltx As Button

        Public lty As Action

        Public ltz As aqv

        Public Sub New(arg0 As aqs)
            If arg0 IsNot Nothing Then
                ltr = arg0.ltr
                lts = arg0.lts
                ltt = arg0.ltt
                ltu = arg0.ltu
                ltv = arg0.ltv
                ltw = arg0.ltw
                ltx = arg0.ltx
                lty = arg0.lty
            End If
        End Sub

        Friend Sub lua(clave As String)

            Me.ltr = clave

            Dim dt As DataTable = LorneRel_ResumenImportacionForm.ObtenerTablaPreflight(Me.ltz.lum.lue, clave)

            ' The source is cleared before binding the new table so the columns of the previous
            ' block are dropped.
            Me.lts.DataSource = Nothing

            Me.lts.DataSource = dt

            ' A null table is reported as 0 rows.
            Me.ltt.Text = "Bloque seleccionado: " & Me.ltz.lum.luf(clave) & " | filas: " & (If(dt Is Nothing, 0, dt.Rows.Count)).ToString(CultureInfo.InvariantCulture)

            If dt IsNot Nothing AndAlso dt.Columns.Count > 0 Then

                ' Sorting is turned off so the rows stay in the order the block's table gives
                ' them.
                For i As Integer = 0 To Me.lts.Columns.Count - 1

                    Me.lts.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable

                Next

            End If

        End Sub

        Friend Sub lub()

            ' A critical validation result disables the button, so the process cannot continue
            ' until ltw is false.
            Me.ltv.Enabled = Not Me.ltw

            If Me.ltw Then

                Me.ltv.Text = "Continuar proceso (bloqueado por validación crítica)"

            Else

                Me.ltv.Text = "Continuar proceso (Master/Destination)"

            End If

        End Sub

        Friend Sub luc(a0 As Object, a1 As EventArgs)

            Me.lud()

        End Sub

    End Class

End Class
