' Stand-in for Microsoft.Office.Interop.Excel (no registry serves the Office PIA): Application,
' Workbooks, Workbook and Sheets. There is no Excel here; the workbook lives in NPOI (.xlsx and
' .xls), is written back with NPOI and exported to PDF with PDFsharp.
Imports System.Runtime.InteropServices
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>Aplicación Excel. CreateObject("Excel.Application") la encuentra por su ProgId.</summary>
    <ProgId("Excel.Application")>
    Public Class Application
        ''' <summary>
        ''' Imitates the Excel application model over NPOI workbooks held in memory. Workbooks.Open
        ''' and Add wrap an NPOI workbook, list it and make it the active one, and Close removes it,
        ''' with the last listed workbook becoming active. Each Workbook caches one Worksheet
        ''' wrapper per NPOI sheet, so repeated lookups of a sheet return the same object.
        ''' </summary>
        Friend Portapapeles As Range

        Public Sub New()
            Workbooks = New Workbooks(Me)
            WorksheetFunction = New WorksheetFunction()
        End Sub

        Public Property DisplayAlerts As Boolean = True
        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property PrintCommunication As Boolean = True
        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property WorksheetFunction As WorksheetFunction

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.Activo
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return New Window(ActiveWorkbook)
            End Get
        End Property

        ''' <summary>False o 0 vacía el portapapeles de la última copia.</summary>
        Public Property CutCopyMode As Object
            Get
                Return If(Portapapeles Is Nothing, CObj(False), CObj(1))
            End Get
            Set(value As Object)
                If Not CBool(value) Then Portapapeles = Nothing
            End Set
        End Property

        Public Function InchesToPoints(Inches As Double) As Double
            Return Inches * 72.0R
        End Function

        ''' <summary>Cierra todos los libros sin guardar, como Excel con DisplayAlerts = False.</summary>
        Public Sub Quit()
            ' Every workbook is closed without saving, whatever DisplayAlerts holds; real Excel
            ' asks whether to save changed workbooks when DisplayAlerts is True.
            Workbooks.Lista.Clear()
            Workbooks.Activo = Nothing
            Portapapeles = Nothing
        End Sub
    End Class

    Public Class Workbooks
        Friend ReadOnly App As Application
        Friend ReadOnly Lista As New List(Of Workbook)
        Friend Activo As Workbook

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        ''' <summary>Abre un .xlsx o .xls real (NPOI elige el formato por su contenido).</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                             Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing,
                             Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing,
                             Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            ' Only Filename is used. ReadOnly, Password, UpdateLinks and the other arguments are
            ' ignored, whereas real Excel applies them, for example by using or asking for the
            ' password of a protected file.
            If Not File.Exists(Filename) Then
                Throw New COMException("No se encuentra el archivo '" & Filename & "'.", &H800A03EC)
            End If
            Dim datos = New MemoryStream(File.ReadAllBytes(Filename))
            Return Registrar(New Workbook(App, WorkbookFactory.Create(datos), Filename))
        End Function

        ''' <summary>Libro nuevo con una hoja, o copia de la plantilla indicada.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Dim plantilla = TryCast(Motor.SinValor(Template), String)
            If plantilla IsNot Nothing AndAlso File.Exists(plantilla) Then
                Return Registrar(New Workbook(App, WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(plantilla))), Nothing))
            End If
            Dim libro As IWorkbook = New XSSFWorkbook()
            libro.CreateSheet("Hoja1")
            Return Registrar(New Workbook(App, libro, Nothing))
        End Function

        Friend Function Registrar(libro As Workbook) As Workbook
            Lista.Add(libro)
            Activo = libro
            Return libro
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly App As Application
        Friend ReadOnly Libro As IWorkbook
        Friend Ruta As String
        Friend HojaActiva As Worksheet
        Private ReadOnly _hojas As New Dictionary(Of ISheet, Worksheet)
        Private ReadOnly _estilos As New Dictionary(Of String, ICellStyle)

        Friend Sub New(app As Application, libro As IWorkbook, ruta As String)
            Me.App = app
            Me.Libro = libro
            Me.Ruta = ruta
            If libro.NumberOfSheets > 0 Then HojaActiva = Hoja(libro.GetSheetAt(Math.Max(0, libro.ActiveSheetIndex)))
        End Sub

        Friend ReadOnly Property EsXls As Boolean
            Get
                Return TypeOf Libro Is HSSFWorkbook
            End Get
        End Property

        Friend Function Hoja(s As ISheet) As Worksheet
            Dim h As Worksheet = Nothing
            If Not _hojas.TryGetValue(s, h) Then
                h = New Worksheet(Me, s)
                _hojas(s) = h
            End If
            Return h
        End Function

        ''' <summary>Estilo derivado de <paramref name="base"/> con un cambio, reutilizado por clave para no agotar los estilos del libro.</summary>
        Friend Function EstiloDerivado(base As ICellStyle, clave As String, cambio As Action(Of ICellStyle)) As ICellStyle
            Dim k = If(base Is Nothing, -1, CInt(base.Index)) & "|" & clave
            Dim st As ICellStyle = Nothing
            If Not _estilos.TryGetValue(k, st) Then
                st = Libro.CreateCellStyle()
                If base IsNot Nothing Then st.CloneStyleFrom(base)
                cambio(st)
                _estilos(k) = st
            End If
            Return st
        End Function

        ''' <summary>Estilo de otro libro traído a este (al pegar entre libros).</summary>
        Friend Function EstiloImportado(origen As ICellStyle, libroOrigen As IWorkbook) As ICellStyle
            If libroOrigen Is Libro Then Return origen
            Return EstiloDerivado(Nothing, "import:" & libroOrigen.GetHashCode() & ":" & origen.Index,
                                  Sub(st)
                                      Try
                                          st.CloneStyleFrom(origen)
                                      Catch
                                          ' Entre .xls y .xlsx NPOI no clona estilos: se queda el estilo por defecto.
                                      End Try
                                  End Sub)
        End Function

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing,
                          Optional AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange, Optional ConflictResolution As Object = Nothing,
                          Optional AddToMru As Object = Nothing, Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing,
                          Optional Local As Object = Nothing)
            ' Password, WriteResPassword, ReadOnlyRecommended, CreateBackup and AccessMode are
            ' ignored here; real Excel applies them to the saved file.
            Dim destino = CStr(If(Motor.SinValor(Filename), Ruta))
            Dim formatoObj = Motor.SinValor(FileFormat)
            Dim formato As Integer
            If formatoObj IsNot Nothing Then
                formato = CInt(formatoObj)
            Else
                Select Case Path.GetExtension(destino).ToLowerInvariant()
                    Case ".xls" : formato = XlFileFormat.xlWorkbookNormal
                    Case ".csv" : formato = XlFileFormat.xlCSV
                    Case Else : formato = XlFileFormat.xlOpenXMLWorkbook
                End Select
            End If
            ' Como Excel, sin extensión se añade la del formato.
            If Path.GetExtension(destino) = "" Then
                destino &= If(formato = XlFileFormat.xlWorkbookNormal, ".xls", If(formato = XlFileFormat.xlCSV OrElse formato = XlFileFormat.xlCSVUTF8, ".csv", ".xlsx"))
            End If
            Motor.GuardarLibro(Me, destino, formato)
            If formato <> XlFileFormat.xlCSV AndAlso formato <> XlFileFormat.xlCSVUTF8 Then Ruta = destino
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            ' When SaveChanges is omitted, changes are dropped without a prompt; real Excel asks
            ' whether to save a changed workbook.
            Dim guardar = Motor.SinValor(SaveChanges)
            If guardar IsNot Nothing AndAlso CBool(guardar) Then
                Dim destino = CStr(If(Motor.SinValor(Filename), Ruta))
                Motor.GuardarLibro(Me, destino, If(Path.GetExtension(destino).ToLowerInvariant() = ".xls", XlFileFormat.xlWorkbookNormal, XlFileFormat.xlOpenXMLWorkbook))
            End If
            App.Workbooks.Lista.Remove(Me)
            If App.Workbooks.Activo Is Me Then App.Workbooks.Activo = App.Workbooks.Lista.LastOrDefault()
        End Sub

        ''' <summary>PDF de todas las hojas del libro.</summary>
        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing,
                                       Optional IncludeDocProperties As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing,
                                       Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional OpenAfterPublish As Object = Nothing,
                                       Optional FixedFormatExtClassPtr As Object = Nothing)
            ' Type, Quality, From, To and OpenAfterPublish are ignored, so an XPS request still
            ' produces a PDF of every sheet; real Excel honours these arguments.
            Dim hojas As New List(Of Worksheet)
            For i = 0 To Libro.NumberOfSheets - 1
                hojas.Add(Hoja(Libro.GetSheetAt(i)))
            Next
            PdfHojas.Exportar(hojas, CStr(Filename), IgnorePrintAreas IsNot Nothing AndAlso Motor.SinValor(IgnorePrintAreas) IsNot Nothing AndAlso CBool(IgnorePrintAreas))
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _libro As Workbook

        Friend Sub New(libro As Workbook)
            _libro = libro
        End Sub

        ''' <summary>Hoja por posición (desde 1) o por nombre.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Dim l = _libro.Libro
                If TypeOf Index Is String Then
                    Dim i = l.GetSheetIndex(CStr(Index))
                    If i < 0 Then Throw New COMException("Subíndice fuera del intervalo", &H8002000B)
                    Return _libro.Hoja(l.GetSheetAt(i))
                End If
                Dim n = CInt(Index)
                If n < 1 OrElse n > l.NumberOfSheets Then Throw New COMException("Subíndice fuera del intervalo", &H8002000B)
                Return _libro.Hoja(l.GetSheetAt(n - 1))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _libro.Libro.NumberOfSheets
            End Get
        End Property

        ''' <summary>Hoja nueva: delante de la activa, o donde digan Before/After.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Count and Type are ignored and exactly one worksheet is added; real Excel adds Count
            ' sheets of the given type.
            Dim l = _libro.Libro
            Dim n = l.NumberOfSheets + 1
            Do While l.GetSheetIndex("Hoja" & n) >= 0
                n += 1
            Loop
            Dim nueva = l.CreateSheet("Hoja" & n)
            Dim antes = TryCast(Motor.SinValor(Before), Worksheet)
            Dim despues = TryCast(Motor.SinValor(After), Worksheet)
            Dim pos As Integer
            If despues IsNot Nothing Then
                pos = l.GetSheetIndex(despues.Hoja) + 1
            ElseIf antes IsNot Nothing Then
                pos = l.GetSheetIndex(antes.Hoja)
            ElseIf _libro.HojaActiva IsNot Nothing Then
                pos = l.GetSheetIndex(_libro.HojaActiva.Hoja)
            Else
                pos = l.NumberOfSheets - 1
            End If
            l.SetSheetOrder(nueva.SheetName, Math.Max(0, Math.Min(pos, l.NumberOfSheets - 1)))
            Dim hoja = _libro.Hoja(nueva)
            hoja.Activate()
            Return hoja
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim l As New List(Of Worksheet)
            For i = 0 To _libro.Libro.NumberOfSheets - 1
                l.Add(_libro.Hoja(_libro.Libro.GetSheetAt(i)))
            Next
            Return l.GetEnumerator()
        End Function
    End Class

    ''' <summary>Ventana activa: solo inmovilizar paneles en la celda seleccionada.</summary>
    Public Class Window
        Private ReadOnly _libro As Workbook

        Friend Sub New(libro As Workbook)
            _libro = libro
        End Sub

        Public Property FreezePanes As Boolean
            Get
                Dim h = _libro?.HojaActiva
                Return h IsNot Nothing AndAlso h.Hoja.PaneInformation IsNot Nothing AndAlso h.Hoja.PaneInformation.IsFreezePane()
            End Get
            Set(value As Boolean)
                Dim h = _libro?.HojaActiva
                If h Is Nothing Then Return
                If value Then
                    h.Hoja.CreateFreezePane(h.SelColumna - 1, h.SelFila - 1)
                Else
                    h.Hoja.CreateFreezePane(0, 0)
                End If
            End Set
        End Property
    End Class

    Public Class WorksheetFunction
        Friend Sub New()
        End Sub

        ''' <summary>Cuenta las celdas no vacías de los rangos (o los valores no vacíos) dados.</summary>
        Public Function CountA(Arg1 As Object, ParamArray Args() As Object) As Double
            Dim total As Double = 0
            For Each a In New Object() {Arg1}.Concat(Args)
                Dim r = TryCast(a, Range)
                If r IsNot Nothing Then
                    For Each celda In r.CeldasExistentes()
                        If celda.CellType <> CellType.Blank Then total += 1
                    Next
                ElseIf Motor.SinValor(a) IsNot Nothing Then
                    total += 1
                End If
            Next
            Return total
        End Function
    End Class

End Namespace
