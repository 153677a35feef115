Namespace FormulaParser
''' <summary>
''' Typed data set of formula components: one ComponentLookup row for each input cell of a formula cell.
''' </summary>
Public Class FormulaCompIdLookup
    Inherits DataSet

    ''' <summary>
    ''' One instance for the data set's whole life, added to Tables in the constructor and returned
    ''' by ComponentLookup.
    ''' </summary>
    Private ReadOnly _componentLookup As New ComponentLookupDataTable

    Public Sub New()
        DataSetName = "FormulaCompIdLookup"
        Tables.Add(_componentLookup)
    End Sub

    Public ReadOnly Property ComponentLookup As ComponentLookupDataTable
        Get
            Return _componentLookup
        End Get
    End Property

    Public Class ComponentLookupDataTable
        Inherits TypedTableBase(Of ComponentLookupRow)

        Public Sub New()
            TableName = "ComponentLookup"
            ' Each row pairs a formula cell (SheetName, CellAddress, CellId) with one cell it
            ' reads (the Component columns); the tests expect Sheet1|E3|Sheet1|C3|3|1, meaning E3,
            ' cell 3, reads C3, cell 1.
            For Each name As String In New String() {"SheetName", "CellAddress", "ComponentSheetName", "ComponentCellAddress"}
                Columns.Add(name, GetType(String))
            Next
            Columns.Add("CellId", GetType(Integer))
            ' In the tests, 0 marks an id that was not resolved: a component off the grid gives
            ' S|C3|S|Z9|1|0, and a formula on a duplicate row gives 0 for both ids.
            Columns.Add("ComponentCellId", GetType(Integer))
        End Sub

        Public Function NewComponentLookupRow() As ComponentLookupRow
            ' NewRow goes through NewRowFromBuilder, so the row really is a ComponentLookupRow; it
            ' stays detached until AddComponentLookupRow adds it.
            Return CType(NewRow(), ComponentLookupRow)
        End Function

        Public Sub AddComponentLookupRow(ByVal row As ComponentLookupRow)
            Rows.Add(row)
        End Sub

        Protected Overrides Function GetRowType() As Type
            Return GetType(ComponentLookupRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New ComponentLookupRow(builder)
        End Function
    End Class

    Public Class ComponentLookupRow
        Inherits DataRow

        ''' <summary>
        ''' Friend, so rows come only from the table through NewRowFromBuilder.
        ''' </summary>
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property SheetName As String
            Get
                Return CStr(Me("SheetName"))
            End Get
            Set(ByVal value As String)
                Me("SheetName") = value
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

        Public Property ComponentSheetName As String
            Get
                Return CStr(Me("ComponentSheetName"))
            End Get
            Set(ByVal value As String)
                Me("ComponentSheetName") = value
            End Set
        End Property

        Public Property ComponentCellAddress As String
            Get
                Return CStr(Me("ComponentCellAddress"))
            End Get
            Set(ByVal value As String)
                Me("ComponentCellAddress") = value
            End Set
        End Property

        ''' <summary>
        ''' CInt and CStr throw on DBNull, so each column must be set before its property is read.
        ''' </summary>
        Public Property CellId As Integer
            Get
                Return CInt(Me("CellId"))
            End Get
            Set(ByVal value As Integer)
                Me("CellId") = value
            End Set
        End Property

        Public Property ComponentCellId As Integer
            Get
                Return CInt(Me("ComponentCellId"))
            End Get
            Set(ByVal value As Integer)
                Me("ComponentCellId") = value
            End Set
        End Property
    End Class
End Class
End Namespace
