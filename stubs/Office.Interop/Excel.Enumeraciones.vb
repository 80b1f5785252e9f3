' Stand-in for Microsoft.Office.Interop.Excel (no registry serves the Office PIA): the enumerations
' the program uses, with Excel's own constant values.
Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Only the members shown exist here, while Excel's own enumerations have more
    ''' (XlFixedFormatQuality also has xlQualityStandard, XlFixedFormatType has xlTypeXPS); the
    ''' values given match Excel's.
    ''' </summary>
    Public Enum XlAutoFilterOperator
        xlAnd = 1
        xlFilterValues = 7
    End Enum

    Public Enum XlBorderWeight
        xlThin = 2
        xlMedium = -4138
    End Enum

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    Public Enum XlFileFormat
        xlCSV = 6
        xlOpenXMLWorkbook = 51
        xlCSVUTF8 = 62
        xlWorkbookNormal = -4143
    End Enum

    Public Enum XlFixedFormatQuality
        xlQualityMinimum = 1
    End Enum

    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum

    Public Enum XlFormatConditionOperator
        xlEqual = 3
    End Enum

    Public Enum XlFormatConditionType
        xlCellValue = 1
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignLeft = -4131
    End Enum

    Public Enum XlInsertFormatOrigin
        xlFormatFromRightOrBelow = 1
    End Enum

    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum XlListObjectSourceType
        xlSrcRange = 1
    End Enum

    Public Enum XlPageOrientation
        xlPortrait = 1
        xlLandscape = 2
    End Enum

    Public Enum XlPaperSize
        xlPaperA3 = 8
        xlPaperA4 = 9
    End Enum

    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum

    Public Enum XlPasteType
        xlPasteAll = -4104
        xlPasteFormats = -4122
        xlPasteFormulasAndNumberFormats = 12
    End Enum

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
    End Enum

    Public Enum XlSaveConflictResolution
        xlLocalSessionChanges = 2
    End Enum

    Public Enum XlVAlign
        xlVAlignCenter = -4108
    End Enum

    Public Enum XlYesNoGuess
        xlYes = 1
    End Enum

End Namespace
