Option Strict On

''' <summary>
''' Field whose Value reads and writes a column of the row inside RowHolder, looked up by this
''' field's Name, instead of storing the value locally.
''' </summary>
Public Class FieldMemory
    Inherits Field

    Private mvarRowHolder As RecSetGDAL.RowHolder

    Public Overrides Property Value() As Object
        Get
            Return mvarRowHolder.Row(mvarName)
        End Get
        Set(ByVal Value As Object)
            mvarRowHolder.Row(mvarName) = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before Value is read or written, or mvarRowHolder is Nothing and the access
    ''' throws.
    ''' </summary>
    Friend WriteOnly Property RowHolder As RecSetGDAL.RowHolder
        Set(value As RecSetGDAL.RowHolder)
            mvarRowHolder = value
        End Set
    End Property

End Class
