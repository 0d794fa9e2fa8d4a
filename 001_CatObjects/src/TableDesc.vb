''' <summary>
''' Describes the fields of a table as an array of records, one for each field. FieldCount sizes the
''' array, and each indexed property reads or writes one record by its zero-based index. Setting
''' FieldCount discards the records already held, so the count is set first and the fields are
''' filled in after it.
''' </summary>
Public Class TableDesc
    Private Structure Campo
        Public FieldLength As Integer
        Public FieldName As String
        Public FieldPrecision As Integer
        Public FieldScale As Integer
        ''' <summary>
        ''' Held as Integer, while the FieldType property exposes it as FieldTypeConstants.
        ''' </summary>
        Public FieldType As Integer
    End Structure

    Private mvarFieldCount As Integer

    ''' <summary>
    ''' Starts with one slot even though FieldCount is 0.
    ''' </summary>
    Private mvarVecFields(0) As Campo

    Public Sub New()

        mvarFieldCount = 0

    End Sub


    Public Property FieldCount() As Integer
        Get
            FieldCount = mvarFieldCount
        End Get
        Set(value As Integer)
            ' ReDim without Preserve resets every record. A value of 3 gives indexes 0 to 2, and 0
            ' gives an empty array.
            ReDim mvarVecFields(value - 1)
            mvarFieldCount = value
        End Set
    End Property


    Public Property FieldName(index As Integer) As String
        Get
            FieldName = mvarVecFields(index).FieldName
        End Get
        Set(value As String)
            mvarVecFields(index).FieldName = value
        End Set
    End Property

    ''' <summary>
    ''' As the default property, desc(i) reads or writes the length of field i.
    ''' </summary>
    Default Public Property FieldLength(index As Integer) As Integer
        Get
            FieldLength = mvarVecFields(index).FieldLength
        End Get
        Set(value As Integer)
            mvarVecFields(index).FieldLength = value
        End Set
    End Property


    Public Property FieldPrecision(index As Integer) As Integer
        Get
            FieldPrecision = mvarVecFields(index).FieldPrecision
        End Get
        Set(value As Integer)
            mvarVecFields(index).FieldPrecision = value
        End Set
    End Property

    Public Property FieldScale(index As Integer) As Integer
        Get
            FieldScale = mvarVecFields(index).FieldScale
        End Get
        Set(value As Integer)
            mvarVecFields(index).FieldScale = value
        End Set
    End Property


    Public Property FieldType(index As Integer) As FieldTypeConstants
        Get
            FieldType = mvarVecFields(index).FieldType
        End Get
        Set(value As FieldTypeConstants)
            mvarVecFields(index).FieldType = value
        End Set
    End Property

End Class
