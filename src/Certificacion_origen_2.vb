' Partial Windows Forms class that releases the form's designer components when it is disposed and
' declares its controls and public state. Its text boxes come in two matching sets: tb_proy_ and
' tb_vista_ with the same suffixes, each beside a label. The public fields are set by whatever
' code opens the form.
Imports System.ComponentModel
Imports System.Diagnostics.Eventing

Imports MySqlConnector

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Certificacion_origen_2
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base disposal run even if disposing the components throws.
        Try
            ' components stays Nothing until a component is added to it, and with disposing False
            ' nothing managed is touched here.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lb_importe_periodo As Label
    Friend WithEvents lb_certificado_anterior As Label
    Friend WithEvents lb_total_certificado As Label
    ''' <summary>
    ''' WithEvents lets Handles clauses elsewhere in this partial class attach to these controls.
    ''' </summary>
    Friend WithEvents tb_proy_amortizado As TextBox
    Friend WithEvents tb_proy_cert_anterior As TextBox
    Friend WithEvents tb_proy_anticipo As TextBox
    Friend WithEvents tb_proy_certificado As TextBox
    Friend WithEvents tb_proy_periodo As TextBox
    Friend WithEvents tb_proy_a_cobrar As TextBox
    Friend WithEvents tb_proy_ejecutado As TextBox
    Friend WithEvents lb_vista As Label
    Friend WithEvents lb_proyecto As Label
    Friend WithEvents tb_vista_a_cobrar As TextBox
    Friend WithEvents tb_vista_ejecutado As TextBox
    Friend WithEvents tb_vista_certificado As TextBox
    Friend WithEvents tb_vista_cert_anterior As TextBox
    Friend WithEvents tb_vista_periodo As TextBox
    Friend WithEvents tb_vista_anticipo As TextBox
    Friend WithEvents tb_vista_amortizado As TextBox
    Friend WithEvents lb_cert_menos1 As Label
    Friend WithEvents tb_proy_estimado As TextBox
    Friend WithEvents lb_total_estimado As Label
    Friend WithEvents tb_vista_estimado As TextBox

#Region "PROPIEDADES"
    ''' <summary>
    ''' Fields are public without property wrappers, so the caller must assign them before the form
    ''' reads them.
    ''' </summary>
    Public _auth_id As String

    Public id_cliente_ As Integer
    ''' <summary>
    ''' ids is created empty, while the lists below stay Nothing until assigned.
    ''' </summary>
    Public ids As New Hashtable
    Public id_asunto_ As Integer
    Public id_isometrico As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public formllamador As Form
    ''' <summary>
    ''' Declared with Dim, so only this class can reach it.
    ''' </summary>
    Dim cargar_lineas As Threading.Thread
    Public repetir_produccion As Integer
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public todos_certificaciones As List(Of String)

#End Region

#Region "DICCIONARIOS GLOBALES ERROR RESTRICCIONES NUEVAS"


#End Region
End Class
