' Declares the value types and enumerations the XMLExcel module shares: cell coordinates with
' absolute-reference flags, field descriptors that embed such a cell, groups holding arrays of
' field indexes, and the choices of range action and shift direction.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Database
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Module XMLExcel

    Friend Structure CellStruct
        Public RowIndex As Integer
        Public ColumnIndex As Integer
        Public IsAbsoluteRow As Boolean
        Public IsAbsoluteColumn As Boolean
    End Structure

    Friend Enum DataTypeValues
        OtherType
        NumericType
        StringType
        DateType
    End Enum

    Friend Structure FieldStruct
        Public Index As Short
        Public Type As DataTypeValues
        Public Cell As CellStruct
        Public IsImage As Boolean
        Public InGroup As Boolean
        Public GroupLevel As Short
    End Structure

    Friend Structure GroupFieldStruct
        Public Index As Short
    End Structure

    Friend Structure GroupStruct
        ''' <summary>
        ''' A new GroupStruct leaves this array as Nothing until it is assigned, so check it before
        ''' reading its length.
        ''' </summary>
        Public Fields() As GroupFieldStruct
    End Structure

    ''' <summary>
    ''' Private, so only code inside this module's parts can use it.
    ''' </summary>
    Private Enum RangeActionValues
        DeleteSheet
        DeleteRange
        InsertRange
        CopyRange
        ClearRange
    End Enum

    Friend Enum ShiftDirectionValues
        ByRow
        ByColumn
    End Enum

End Module
