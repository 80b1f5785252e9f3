Option Strict On
Option Explicit On

Imports System.Globalization

''' <summary>
''' Asegura en los circuitos la foto de las faltas predeterminadas del asunto.
''' </summary>
''' <remarks>
''' Cada falta predeterminada activa del asunto debe existir en cada circuito del
''' asunto que no esté dado de baja, como una falta registrada más. Solo se inserta
''' la combinación (predeterminada, circuito) que aún no tenga una falta vigente.
''' </remarks>
Public Module CircuitoFaltasPredeterminadas

    ''' <summary>Asegura las predeterminadas en todos los circuitos del asunto.</summary>
    Public Function AsegurarEnAsunto(fn As Funciones, idAsunto As Integer, authId As Integer) As Integer
        If fn Is Nothing OrElse idAsunto <= 0 Then Return 0
        Try
            ' Any error returns 0, the same as when every circuit already has its defaults.
            Return fn.ejecutar_insert(SqlAsegurar(idAsunto, authId, ""))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>Asegura las predeterminadas en un único circuito.</summary>
    Public Function AsegurarEnCircuito(fn As Funciones, idAsunto As Integer,
                                       idCircuito As Integer, authId As Integer) As Integer
        If fn Is Nothing OrElse idAsunto <= 0 OrElse idCircuito <= 0 Then Return 0
        Try
            Return fn.ejecutar_insert(SqlAsegurar(idAsunto, authId,
                " AND c.id_circuito = " & idCircuito.ToString(CultureInfo.InvariantCulture)))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Da de baja la foto de predeterminadas de un circuito, sin tocar las faltas
    ''' que no vienen de una predeterminada. Es el reverso de asegurar.
    ''' </summary>
    Public Function DarDeBajaEnCircuito(fn As Funciones, idCircuito As Integer, authId As Integer) As Integer
        If fn Is Nothing OrElse idCircuito <= 0 Then Return 0
        Try
            ' This is a soft delete stamped with time and user. A later assurance inserts fresh
            ' copies, because its duplicate check ignores deleted rows.
            Return fn.ejecutar_update(
                "UPDATE DodoM_circuitos_faltas
                    SET f_eliminar = NOW(), e_eliminar = " & authId.ToString(CultureInfo.InvariantCulture) & "
                  WHERE f_eliminar IS NULL
                    AND id_falta_predeterminada IS NOT NULL
                    AND id_circuito = " & idCircuito.ToString(CultureInfo.InvariantCulture))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' filtroCircuito is appended to the end of the WHERE clause, so it must be empty or start with
    ''' " AND".
    ''' </summary>
    Private Function SqlAsegurar(idAsunto As Integer, authId As Integer, filtroCircuito As String) As String
        Dim a As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' A non-positive authId is stored as a NULL creator.
        Dim uuid As String = If(authId > 0, authId.ToString(CultureInfo.InvariantCulture), "NULL")
        ' The CROSS JOIN pairs every live circuit with every active default defect. The LEFT JOIN
        ' with f.id_circ_faltas IS NULL keeps only pairs with no live defect, so running this
        ' again inserts nothing new. Description, type and origin are copied as they stand at
        ' insertion.
        Return "INSERT INTO DodoM_circuitos_faltas
                    (id_circuito, id_falta_predeterminada, tipo_falta, origen,
                     id_disciplica_faltas, descripcion, descripcion_en, f_falta, e_crear, f_crear)
                SELECT c.id_circuito, p.id_falta_predeterminada, p.tipo_falta, p.origen,
                       p.id_disciplica_faltas, p.descripcion, p.descripcion_en,
                       CURDATE(), " & uuid & ", NOW()
                FROM gstpr_wm_circuitos c
                CROSS JOIN DodoM_circuitos_faltas_predeterminadas p
                LEFT JOIN DodoM_circuitos_faltas f
                       ON f.id_circuito = c.id_circuito
                      AND f.id_falta_predeterminada = p.id_falta_predeterminada
                      AND f.f_eliminar IS NULL
                WHERE c.id_asunto = " & a & " AND c.f_eliminar IS NULL
                  AND p.id_asunto = " & a & " AND p.f_eliminar IS NULL AND p.activo = 1
                  AND f.id_circ_faltas IS NULL" & filtroCircuito
    End Function

End Module
