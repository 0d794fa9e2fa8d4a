Option Strict On


''' <summary>
''' Holds one column's name, type, value, size and scale in private fields, with no checks on what
''' is assigned.
''' </summary>
Public Class Field
	''' <summary>
	''' Protected so that FieldMemory can use the name as the column key into its row.
	''' </summary>
	Protected mvarName As String 'local copy
	Private mvarType As FieldTypeConstants 'local copy
	Private mvarValue As Object 'local copy
       Private mvarValueAsString As String
       Private mvarDefinedSize As Integer
       Private mvarNumericScale As Integer
       Private mvarNCampo As Short
       Private mvarStream As Integer
       Private mvarRow As System.Data.DataRow

	Public Property Name() As String
		Get
			Name = mvarName
		End Get
		Set(ByVal Value As String)
			mvarName = Value
		End Set
	End Property
	
	Public Property Type() As FieldTypeConstants
		Get
			Type = mvarType
		End Get
		Set(ByVal Value As FieldTypeConstants)
			mvarType = Value
		End Set
	End Property

       ''' <summary>
       ''' Overridable so that a subclass can keep the value somewhere else; this base version just
       ''' stores the object as given.
       ''' </summary>
       Public Overridable Property Value() As Object
           Get
               Value = mvarValue
           End Get
           Set(ByVal Value As Object)
               mvarValue = Value
           End Set
       End Property

       Public Property DefinedSize() As Integer
           Get
               DefinedSize = mvarDefinedSize
           End Get
           Set(ByVal Value As Integer)
               mvarDefinedSize = Value
           End Set
       End Property
       Public Property NumericScale() As Integer
           Get
               NumericScale = mvarNumericScale
           End Get
           Set(ByVal Value As Integer)
               mvarNumericScale = Value
           End Set
       End Property
       Public ReadOnly Property ValueAsString() As String
           Get
               ValueAsString = mvarValueAsString
           End Get
       End Property

       ''' <summary>
       ''' Records the stream number and the 1-based or 0-based column number exactly as passed,
       ''' without checking them.
       ''' </summary>
       Public Function BindOutputColumn(rem_stream As Integer, nCampo As Short) As Integer
           Try
               mvarNCampo = nCampo
               mvarStream = rem_stream
           Catch ex As Exception
               ShowError("Campo.BindOutputColumn", Nothing, False)
           End Try
       End Function

       ''' <summary>
       ''' Keeps a reference to the given DataRow rather than copying its values.
       ''' </summary>
       Public Sub setRow(Row As DataRow)
           mvarRow = Row
       End Sub

   End Class
