' Classifies a table cell as a data, header, total or invalid cell.
Imports System.Linq.Expressions

Public Enum TableCellType
    DataCell
    HeaderCell
    TotalCell
    InvalidCell
End Enum
