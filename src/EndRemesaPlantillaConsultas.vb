' Helpers for building remesa spreadsheets. A database lookup picks one of two template codes per
' asunto, and the caller uses that code to choose which embedded workbook to deploy. Each deploy
' method first makes sure the fixed remesas folder exists, then writes the template there. The SQL
' helper returns a column expression for the welder code, which differs for one specific asunto.
' Output file names are derived from the remesa text.
Imports System.Globalization
Imports System.IO

Public Module EndRemesaPlantillaConsultas

    Public Const TablaPlantillaAsunto As String = "DodoM_end_remesa_plantilla_asunto"
    Public Const PlantillaOcaDefault As String = "OCA_DEFAULT"
    Public Const PlantillaHvoPtTuv As String = "HVO_PT_TUV"

    ''' <summary>
    ''' Absolute folder shared by both deploy methods and AsegurarDirectorioRemesas; the trailing
    ''' backslash is harmless to Path.Combine.
    ''' </summary>
    Public Const RutaDirRemesas As String = "C:\Solvirel_dodom\Control_Calidad\Remesas\"

    Public Const NombreTplOca As String = "remesa_calidad.xlsx"
    Public Const NombreTplHvoPt As String = "remesa_hvo_pt.xlsx"

    Public Const AsuntoCodSoldadorPortugal As Integer = 170380

    ''' <summary>
    ''' Only ever returns one of the two template constants; a stored value matches after trimming
    ''' and upper-casing, so " hvo_pt_tuv " yields PlantillaHvoPtTuv, while a missing row, a
    ''' non-positive id or any other text yields the default.
    ''' </summary>
    Public Function ObtenerCodPlantilla(funciones As Funciones, idAsunto As Integer) As String
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return PlantillaOcaDefault
        Try
            Dim dt As DataTable = funciones.Consulta_datatable("SELECT cod_plantilla FROM DodoM_end_remesa_plantilla_asunto WHERE id_asunto = " &
                                                               idAsunto.ToString(CultureInfo.InvariantCulture) & " LIMIT 1")
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return PlantillaOcaDefault
            Dim cod As String = dt.Rows(0)("cod_plantilla").ToString().Trim().ToUpperInvariant()
            If cod = PlantillaHvoPtTuv Then Return PlantillaHvoPtTuv
            Return PlantillaOcaDefault
        Catch
            Return PlantillaOcaDefault
        End Try
    End Function

    Public Function EsPlantillaHvoPt(codPlantilla As String) As Boolean
        Return String.Equals(codPlantilla, PlantillaHvoPtTuv, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns a SQL fragment, not a value; for the matching asunto it prefers the trimmed Portugal
    ''' code when non-blank, otherwise the regular code, and a blank alias becomes "e".
    ''' </summary>
    Public Function SqlCodSoldadorRemesa(idAsunto As Integer, aliasEmpleado As String) As String
        Dim alias1 As String = If(String.IsNullOrWhiteSpace(aliasEmpleado), "e", aliasEmpleado.Trim())
        If idAsunto <> AsuntoCodSoldadorPortugal Then Return alias1 & ".cod_soldador"
        Return "IF(LENGTH(TRIM(" & alias1 & ".cod_soldador_Portugal)) > 0, TRIM(" & alias1 & ".cod_soldador_Portugal), " & alias1 & ".cod_soldador)"
    End Function

    Public Function AsegurarDirectorioRemesas() As String
        If Not Directory.Exists(RutaDirRemesas) Then Directory.CreateDirectory(RutaDirRemesas)
        Return RutaDirRemesas
    End Function

    Public Function NombreArchivoSalidaRemesa(textoRemesa As String, idRemesa As Integer) As String
        Dim nombre As String = (If(textoRemesa, "")).Trim()
        If nombre.Length = 0 Then Return "Remesa_" & idRemesa.ToString(CultureInfo.InvariantCulture)
        ' Drops a leading parenthesised prefix, e.g. "(12) Lote A" becomes "Lote A"; "(12)" alone
        ' is kept because nothing follows the closing parenthesis.
        If nombre.StartsWith("(", StringComparison.Ordinal) Then
            Dim cierre = nombre.IndexOf(")"c)
            If cierre >= 0 AndAlso cierre + 1 < nombre.Length Then nombre = nombre.Substring(cierre + 1).Trim()
        End If
        For Each ilegal In Path.GetInvalidFileNameChars()
            nombre = nombre.Replace(ilegal, "_"c)
        Next
        nombre = nombre.Trim()
        If nombre.Length = 0 Then nombre = "Remesa_" & idRemesa.ToString(CultureInfo.InvariantCulture)
        Return nombre
    End Function

    Public Function DesplegarPlantillaOca() As String
        AsegurarDirectorioRemesas()
        Dim rutaFisica As String = Path.Combine(RutaDirRemesas, NombreTplOca)
        Dim bytes As Byte() = My.Resources.remesa_calidad_modificado_por_oca
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Throw New InvalidOperationException("No se encontró el recurso embebido 'remesa_calidad_modificado_por_oca'.")
        End If
        ' Overwrites any existing file on every call and throws before writing if the resource is
        ' empty.
        File.WriteAllBytes(rutaFisica, bytes)
        Return rutaFisica
    End Function

    Public Function DesplegarPlantillaHvoPt() As String
        AsegurarDirectorioRemesas()
        Dim rutaFisica As String = Path.Combine(RutaDirRemesas, NombreTplHvoPt)
        Dim bytes As Byte() = My.Resources.remesa_hvo_pt
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Throw New InvalidOperationException("No se encontró el recurso embebido 'remesa_hvo_pt'.")
        End If
        File.WriteAllBytes(rutaFisica, bytes)
        Return rutaFisica
    End Function

End Module
