' Holds the outcome tallies for two volcado operations on the main form (consultas 4 and 7) and
' the mode enum for consulta 7; each structure is a plain value whose counters start at zero.
Option Strict On
Imports MySqlConnector
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DataGridViewAutoFilter



Imports Renci.SshNet
Imports OpenPop.Mime.Header

Imports System.Net.Mail
Imports OpenPop.Pop3
Imports System.Deployment.Application
Imports System.Deployment
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Security.AccessControl


Imports System.Security.Cryptography
Imports System.Diagnostics.Eventing.Reader

Imports JalnoVio.ParteProduccionDiaria_Consultas

Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    Private Structure ResultadoVolcadoConsulta4
        Public Inserts As Integer
        Public Updates As Integer
        Public Omitidas As Integer
        Public Errores As Integer
        ''' <summary>
        ''' This list starts as Nothing in a new structure value, so it must be created before rows
        ''' are added.
        ''' </summary>
        Public FilasSoldadoCompletado As List(Of Integer)
    End Structure

    Private Structure ResultadoVolcadoConsulta7
        Public Inserts As Integer
        Public Updates As Integer
        Public Omitidas As Integer
        Public Errores As Integer

        ''' <summary>
        ''' RegistrosInsertados and RegistrosActualizados only read Inserts and Updates, so they
        ''' always match those fields.
        ''' </summary>
        Public ReadOnly Property RegistrosInsertados As Integer
            Get
                Return Inserts
            End Get
        End Property

        Public ReadOnly Property RegistrosActualizados As Integer
            Get
                Return Updates
            End Get
        End Property

        ''' <summary>
        ''' Omitidas and Errores are not counted; for example, 3 inserts, 2 updates and 4 omitted
        ''' give 5.
        ''' </summary>
        Public ReadOnly Property TotalCambios As Integer
            Get
                Return Inserts + Updates
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Explicit values keep the numbering fixed if members are reordered. FaltantesOrigen is the
    ''' name the volcado (Form_DodoMilenium.Consulta7AplicarVolcado) uses for the phase-1 "Faltantes" rows.
    ''' </summary>
    Private Enum Consulta7Modo
        Faltantes = 0
        Distintos = 1
        ''' <summary>
        ''' Both members have the value 0, so a Select Case on Consulta7Modo cannot tell them apart.
        ''' </summary>
        FaltantesOrigen = Faltantes
    End Enum

End Class
