' Stand-in for Word's interop enumerations: the members the project's files name, with Word's values.
Namespace Microsoft.Office.Interop.Word
    ''' <summary>
    ''' Word's WdSelectionType also names 0, as wdNoSelection; with no member for 0 here, a value
    ''' left at its default shows as 0 rather than as a name.
    ''' </summary>
    Public Enum WdSelectionType
        wdSelectionIP = 1
        wdSelectionNormal = 2
    End Enum
    Public Enum WdUnits
        wdCharacter = 1
    End Enum
    Public Enum WdMovementType
        wdMove = 0
        wdExtend = 1
    End Enum
    Public Enum WdFieldType
        wdFieldEmpty = -1
        wdFieldRef = 3
        wdFieldSequence = 12
    End Enum
    Public Enum WdCollapseDirection
        wdCollapseEnd = 0
        wdCollapseStart = 1
    End Enum
    Public Enum WdFindWrap
        wdFindStop = 0
    End Enum
    Public Enum WdReplace
        wdReplaceNone = 0
        wdReplaceOne = 1
        wdReplaceAll = 2
    End Enum
    Public Enum WdParagraphAlignment
        wdAlignParagraphLeft = 0
        wdAlignParagraphCenter = 1
        wdAlignParagraphRight = 2
        wdAlignParagraphJustify = 3
    End Enum
    Public Enum WdBorderType
        wdBorderTop = -1
        wdBorderLeft = -2
        wdBorderBottom = -3
        wdBorderRight = -4
    End Enum
    Public Enum WdLineStyle
        wdLineStyleNone = 0
        wdLineStyleSingle = 1
    End Enum
    Public Enum WdLineWidth
        wdLineWidth075pt = 6
        wdLineWidth150pt = 12
    End Enum
    Public Enum WdOutlineLevel
        wdOutlineLevel1 = 1
        wdOutlineLevel2 = 2
        wdOutlineLevel3 = 3
        wdOutlineLevel4 = 4
        wdOutlineLevelBodyText = 10
    End Enum
    Public Enum WdInlineShapeType
        wdInlineShapeEmbeddedOLEObject = 1
        wdInlineShapeLinkedOLEObject = 2
        wdInlineShapePicture = 3
        wdInlineShapeLinkedPicture = 4
        wdInlineShapeOLEControlObject = 5
    End Enum
    Public Enum WdRevisionType
        wdRevisionInsert = 1
        wdRevisionDelete = 2
    End Enum
    Public Enum WdColor
        wdColorAutomatic = -16777216
        wdColorBlack = 0
        wdColorRed = 255
        wdColorBlue = 16711680
    End Enum
    Public Enum WdCharacterCase
        wdLowerCase = 0
        wdUpperCase = 1
    End Enum
    Public Enum WdViewType
        wdPrintView = 3
    End Enum
    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum
    Public Enum WdExportOptimizeFor
        wdExportOptimizeForPrint = 0
    End Enum
    Public Enum WdExportRange
        wdExportAllDocument = 0
    End Enum
    Public Enum WdExportItem
        wdExportDocumentContent = 0
    End Enum
    Public Enum WdExportCreateBookmarks
        wdExportCreateHeadingBookmarks = 1
    End Enum
    Public Enum WdLineSpacing
        wdLineSpaceSingle = 0
        wdLineSpace1pt5 = 1
        wdLineSpaceExactly = 4
        wdLineSpaceMultiple = 5
    End Enum
    Public Enum WdTabAlignment
        wdAlignTabLeft = 0
        wdAlignTabCenter = 1
        wdAlignTabRight = 2
    End Enum
    Public Enum WdTabLeader
        wdTabLeaderSpaces = 0
    End Enum
    Public Enum WdListNumberStyle
        wdListNumberStyleArabic = 0
    End Enum
    Public Enum WdTrailingCharacter
        wdTrailingTab = 0
    End Enum
    Public Enum WdListLevelAlignment
        wdListLevelAlignLeft = 0
    End Enum
    Public Enum WdOrientation
        wdOrientPortrait = 0
    End Enum
    Public Enum WdStyleType
        wdStyleTypeParagraph = 1
    End Enum
End Namespace
