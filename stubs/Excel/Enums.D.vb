' Stand-in for enums of Excel's interop assembly (values as in Excel) used by the configuration, catalogue and KQTN jobs.
Namespace Microsoft.Office.Interop.Excel
    Public Enum XlCutCopyMode
        xlCopy = 1
        xlCut = 2
    End Enum

    Public Enum XlReferenceType
        xlAbsolute = 1
        xlAbsRowRelColumn = 2
        xlRelRowAbsColumn = 3
        xlRelative = 4
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
        xlDash = -4115
        xlLineStyleNone = -4142
    End Enum

    Public Enum XlBorderWeight
        xlHairline = 1
        xlThin = 2
        xlMedium = -4138
        xlThick = 4
    End Enum

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum
End Namespace
