' Designer half of a Windows Forms form: it declares the form's grid columns, two button groups
' and public fields, and releases designer components on disposal.
Imports System.Data.SqlClient
Imports Microsoft.Identity.Client

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Formato_tnp
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base dispose run even if disposing the components throws.
        Try
            ' Components are released only on an explicit Dispose, when disposing is True, not
            ' during finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind event handlers to these controls.
    ''' </summary>
    Friend WithEvents importe As DataGridViewTextBoxColumn
    Friend WithEvents id_linea As DataGridViewTextBoxColumn
    Friend WithEvents id_clasif_linea As DataGridViewTextBoxColumn
    Friend WithEvents gb_estado_tnp As GroupBox
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents bt_cliente_aceptado As Button
    Friend WithEvents bt_cliente_firmado As Button
    Friend WithEvents bt_cliente_rechazado As Button
    Friend WithEvents gb_imprimir As GroupBox
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents bt_imprimir_excel As Button
    Friend WithEvents bt_imprimir_pdf As Button

    ''' <summary>
    ''' Public fields with no initializer: the strings, lists and Form stay Nothing and the integers
    ''' zero until other code assigns them.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public orden_trabajo As String
    Public formllamador As Form
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)

End Class
