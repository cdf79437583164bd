' Stand-in for Microsoft's ADO library (ADODB), which has no package here and needs COM: a
' disconnected in-memory Recordset that keeps its rows in a System.Data.DataTable, with only the
' members that parts 003 to 006 call.

''' <summary>The field types the parts append, at ADO's values.</summary>
Public Enum DataTypeEnum
    adInteger = 3
    adSingle = 4
    adDouble = 5
    adDate = 7
    adBoolean = 11
    adTinyInt = 16
    adBigInt = 20
    adDBTime = 134
    adVarChar = 200
    adVarWChar = 202
End Enum

''' <summary>The field attributes the parts name, at ADO's values.</summary>
Public Enum FieldAttributeEnum
    adFldUnspecified = -1
    adFldIsNullable = &H20
    adFldMayBeNull = &H40
End Enum

Public Class Recordset
    Friend ReadOnly Table As New DataTable()
    Private view As DataView
    Private position As Integer
    Private vFilter As String = ""

    Public ReadOnly Property Fields As New Fields(Me)

    ''' <summary>Opens the recordset on the fields appended so far; rows can then be added.</summary>
    Public Sub Open()
        view = New DataView(Table)
        position = 0
    End Sub

    ''' <summary>Adds an empty row and makes it the current one.</summary>
    Public Sub AddNew()
        Table.Rows.Add(Table.NewRow())
        position = view.Count - 1
    End Sub

    ''' <summary>Rows are written as their fields are set, so there is nothing left to save.</summary>
    Public Sub Update()
    End Sub

    Public Sub MoveFirst()
        position = 0
    End Sub

    Public Sub MoveNext()
        position += 1
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return position >= view.Count
        End Get
    End Property

    ''' <summary>The rows that the current Filter lets through.</summary>
    Public ReadOnly Property RecordCount As Integer
        Get
            Return view.Count
        End Get
    End Property

    ''' <summary>A criteria string such as "download=0"; "" shows every row again.</summary>
    Public Property Filter As String
        Get
            Return vFilter
        End Get
        Set(value As String)
            vFilter = value
            view.RowFilter = value
            position = 0
        End Set
    End Property

    Friend ReadOnly Property CurrentRow As DataRow
        Get
            If position < 0 OrElse EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return view(position).Row
        End Get
    End Property
End Class

Public Class Fields
    Private ReadOnly owner As Recordset
    Private ReadOnly list As New List(Of Field)

    Friend Sub New(owner As Recordset)
        Me.owner = owner
    End Sub

    Public Sub Append(Name As String, Type As DataTypeEnum, Optional DefinedSize As Integer = 0, Optional Attrib As FieldAttributeEnum = FieldAttributeEnum.adFldUnspecified)
        Dim netType As System.Type
        Select Case Type
            Case DataTypeEnum.adInteger : netType = GetType(Integer)
            Case DataTypeEnum.adSingle : netType = GetType(Single)
            Case DataTypeEnum.adDouble : netType = GetType(Double)
            Case DataTypeEnum.adDate, DataTypeEnum.adDBTime : netType = GetType(Date)
            Case DataTypeEnum.adBoolean : netType = GetType(Boolean)
            Case DataTypeEnum.adTinyInt : netType = GetType(Byte)
            Case DataTypeEnum.adBigInt : netType = GetType(Long)
            Case Else : netType = GetType(String)
        End Select
        list.Add(New Field(owner, owner.Table.Columns.Add(Name, netType), Type) With {.Attributes = Attrib})
    End Sub

    ''' <summary>A field by name (in any letter case) or by ordinal.</summary>
    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                Dim column As DataColumn = owner.Table.Columns(CStr(Index))
                If column IsNot Nothing Then Return list(column.Ordinal)
            ElseIf CInt(Index) >= 0 AndAlso CInt(Index) < list.Count Then
                Return list(CInt(Index))
            End If
            Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property
End Class

Public Class Field
    Private ReadOnly owner As Recordset
    Private ReadOnly column As DataColumn

    Friend Sub New(owner As Recordset, column As DataColumn, type As DataTypeEnum)
        Me.owner = owner
        Me.column = column
        Me.Type = type
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return column.ColumnName
        End Get
    End Property

    Public ReadOnly Property Type As DataTypeEnum

    Public Property Attributes As FieldAttributeEnum

    ''' <summary>The value on the current row: DBNull where none was set, Nothing is stored as DBNull.</summary>
    Public Property Value As Object
        Get
            Return owner.CurrentRow(column)
        End Get
        Set(value As Object)
            ' A time field keeps only the time of day, on ADO's day zero (30 December 1899).
            If Type = DataTypeEnum.adDBTime AndAlso value IsNot Nothing AndAlso Not IsDBNull(value) Then value = Date.FromOADate(0) + Convert.ToDateTime(value).TimeOfDay
            owner.CurrentRow(column) = If(value, DBNull.Value)
        End Set
    End Property
End Class
