' Pairs a cell's sheet and address with another sheet and address.
Namespace FormulaParser
Public Structure Duplicate
    Public SheetName As String
    Public CellAddress As String
    Public DuplicateSheetName As String
    Public DuplicateCellAddress As String
End Structure
End Namespace
