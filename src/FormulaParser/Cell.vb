Namespace FormulaParser
''' <summary>
''' Typed data set of the parsed grid cells: one Table1 row for each labelled crossing.
''' </summary>
Public Class Cell
    Inherits DataSet

    ''' <summary>
    ''' Created with the data set and added to Tables in the constructor, so Table1 always returns
    ''' this same instance.
    ''' </summary>
    Private ReadOnly _table1 As New Table1DataTable

    Public Sub New()
        DataSetName = "Cell"
        ' Registering the table makes it part of this data set; without it, the table would have
        ' no DataSet and could not be reached through Tables.
        Tables.Add(_table1)
    End Sub

    Public ReadOnly Property Table1 As Table1DataTable
        Get
            Return _table1
        End Get
    End Property

    Public Class Table1DataTable
        Inherits TypedTableBase(Of Table1Row)

        Public Sub New()
            TableName = "Table1"
            ' Column order is the order of each row's ItemArray. The tests join it with "|" and
            ' expect
            ' CellId|SheetName|SectionName|ColName|RowName|CellAddress|OnSheetCalcInd|Formula,
            ' such as 3|Sheet1|Costs|Mean|Rent|E3|1|((@C3+@D3)/ 2), so adding or moving a column
            ' changes that output.
            Columns.Add("CellId", GetType(Integer))
            For Each name As String In New String() {"SheetName", "SectionName", "ColName", "RowName", "CellAddress"}
                Columns.Add(name, GetType(String))
            Next
            ' The tests read this as a flag: 1 on formula cells and 0 on value cells, whose
            ' Formula is left empty.
            Columns.Add("OnSheetCalcInd", GetType(Integer))
            Columns.Add("Formula", GetType(String))
        End Sub

        Public Function NewTable1Row() As Table1Row
            ' NewRow builds the row through NewRowFromBuilder below, which is why this cast holds;
            ' the row stays detached until AddTable1Row adds it.
            Return CType(NewRow(), Table1Row)
        End Function

        Public Sub AddTable1Row(ByVal row As Table1Row)
            Rows.Add(row)
        End Sub

        Protected Overrides Function GetRowType() As Type
            ' Tells DataTable which row type to use when it makes arrays of rows.
            Return GetType(Table1Row)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New Table1Row(builder)
        End Function
    End Class

    Public Class Table1Row
        Inherits DataRow

        ''' <summary>
        ''' Friend, so rows come only from the table through NewRowFromBuilder.
        ''' </summary>
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' Each getter converts the stored object with CInt or CStr, and both throw
        ''' InvalidCastException for DBNull, so a column left unset on a row throws when read
        ''' through its property; set every column before reading.
        ''' </summary>
        Public Property CellId As Integer
            Get
                Return CInt(Me("CellId"))
            End Get
            Set(ByVal value As Integer)
                Me("CellId") = value
            End Set
        End Property

        Public Property SheetName As String
            Get
                Return CStr(Me("SheetName"))
            End Get
            Set(ByVal value As String)
                Me("SheetName") = value
            End Set
        End Property

        Public Property SectionName As String
            Get
                Return CStr(Me("SectionName"))
            End Get
            Set(ByVal value As String)
                Me("SectionName") = value
            End Set
        End Property

        Public Property ColName As String
            Get
                Return CStr(Me("ColName"))
            End Get
            Set(ByVal value As String)
                Me("ColName") = value
            End Set
        End Property

        Public Property RowName As String
            Get
                Return CStr(Me("RowName"))
            End Get
            Set(ByVal value As String)
                Me("RowName") = value
            End Set
        End Property

        Public Property CellAddress As String
            Get
                Return CStr(Me("CellAddress"))
            End Get
            Set(ByVal value As String)
                Me("CellAddress") = value
            End Set
        End Property

        Public Property OnSheetCalcInd As Integer
            Get
                Return CInt(Me("OnSheetCalcInd"))
            End Get
            Set(ByVal value As Integer)
                Me("OnSheetCalcInd") = value
            End Set
        End Property

        Public Property Formula As String
            Get
                Return CStr(Me("Formula"))
            End Get
            Set(ByVal value As String)
                Me("Formula") = value
            End Set
        End Property
    End Class
End Class
End Namespace
