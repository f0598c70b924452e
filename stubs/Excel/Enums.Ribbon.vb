' Stand-in for more enums of Excel's interop assembly (values as in Excel), used by the ribbon's jobs.
Namespace Microsoft.Office.Interop.Excel
    Public Enum XlPasteType
        xlPasteAll = -4104
        xlPasteFormats = -4122
        xlPasteFormulas = -4123
        xlPasteValues = -4163
    End Enum

    Public Enum XlCellType
        xlCellTypeConstants = 2
        xlCellTypeBlanks = 4
        xlCellTypeVisible = 12
        xlCellTypeFormulas = -4123
    End Enum

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    ''' <summary>
    ''' Excel's XlHAlign also has fill, justify and distributed values, which this stub leaves out.
    ''' </summary>
    Public Enum XlHAlign
        xlHAlignGeneral = 1
        xlHAlignCenterAcrossSelection = 7
        xlHAlignCenter = -4108
        xlHAlignLeft = -4131
        xlHAlignRight = -4152
    End Enum

    Public Enum XlVAlign
        xlVAlignBottom = -4107
        xlVAlignCenter = -4108
        xlVAlignTop = -4160
    End Enum

    Public Enum XlPaperSize
        xlPaperA4 = 9
    End Enum

    Public Enum XlFixedFormatType
        xlTypePDF = 0
        xlTypeXPS = 1
    End Enum

    Public Enum XlFixedFormatQuality
        xlQualityStandard = 0
        xlQualityMinimum = 1
    End Enum
End Namespace
