''' <summary>
''' Describes one column of a result and reads its current value from one of two sources. When
''' setRow has been given a DataRow, Value reads the column named by FieldName from that row.
''' Otherwise Value reads column mvarNCampo of the stream handle stored by BindOutputColumn, through
''' the declaresSDE getters. FieldType holds a declaresSDE type code that picks the getter and the
''' .NET type returned, and COFieldType maps the same code onto FieldTypeConstants. So FieldType,
''' and either setRow or BindOutputColumn, must be set before Value is read.
''' </summary>
Friend Class Campo

    Private mvarNCampo As Short
    Private mvarStream As Integer
    Private mvarRow As DataRow
    Private mvarFieldName As String
    Private mvarFieldType As Integer
    Public DefinedSize As Integer 'integer
    Public NumericScale As Integer
    Private ValueInteger As Short
    Private ValueLong As Integer
    Private ValueSingle As Single
    Private ValueDouble As Double
    ''' <summary>
    ''' Filled by SE_stream_get_string, which is handed its first element; Value reads at most
    ''' indexes 0 to 199 of its 201 bytes.
    ''' </summary>
    Private ValueString(200) As Byte
    Private ValueCaracter As String
    Private mvarValorNulo As Short

    Public ReadOnly Property Name() As String
        Get
            Try
                Return mvarFieldName
            Catch ex As Exception
                ShowError("Campo.Name.Get")
            End Try
        End Get

    End Property
    Public Property FieldName() As String
        Get
            Try
                Return mvarFieldName
            Catch ex As Exception
                ShowError("Campo.FieldName.Get")
            End Try
        End Get
        Set(ByVal value As String)
            Try
                ' Stored upper-cased, so Name and FieldName return the upper-case form, and the
                ' DataRow lookup in Value uses it too.
                mvarFieldName = UCase(value)
            Catch ex As Exception
                ShowError("Campo.FieldName.Set")
            End Try
        End Set
    End Property
    Public ReadOnly Property COFieldType() As FieldTypeConstants
        Get
            Try
                ' Smallint and integer codes both report moLong, and float and double both report
                ' moDouble; any other code leaves the result at its default value.
                Select Case mvarFieldType
                    Case declaresSDE.SE_STRING_TYPE
                        COFieldType = FieldTypeConstants.moString
                    Case declaresSDE.SE_SMALLINT_TYPE
                        COFieldType = FieldTypeConstants.moLong
                    Case declaresSDE.SE_INTEGER_TYPE
                        COFieldType = FieldTypeConstants.moLong
                    Case declaresSDE.SE_FLOAT_TYPE
                        COFieldType = FieldTypeConstants.moDouble
                    Case declaresSDE.SE_DOUBLE_TYPE
                        COFieldType = FieldTypeConstants.moDouble
                End Select
            Catch ex As Exception
                ShowError("Campo.FieldType.Get")
            End Try
        End Get
    End Property
    Public Property FieldType() As Integer
        Get
            Try
                Return mvarFieldType
            Catch ex As Exception
                ShowError("Campo.FieldType.Get")
            End Try
        End Get

        Set(ByVal value As Integer)
            Try
                mvarFieldType = value
            Catch ex As Exception
                ShowError("Campo.FieldType.Set")
            End Try
        End Set

    End Property
    Public ReadOnly Property Value() As Object
        Get
            Try
                ' A bound row takes precedence over the stream: once setRow has received a row,
                ' the stream handle is not read until setRow is called again with Nothing.
                If mvarRow IsNot Nothing Then

                    Select Case mvarFieldType
                        Case declaresSDE.SE_STRING_TYPE
                            ' A DBNull cell returns the type's empty value (an empty string, 0 or
                            ' 0.0) instead of DBNull.
                            If Type.GetTypeCode(mvarRow(mvarFieldName).GetType) = TypeCode.DBNull Then
                                Return ""
                            Else
                                Return mvarRow(mvarFieldName).ToString
                            End If
                        Case declaresSDE.SE_SMALLINT_TYPE
                            If Type.GetTypeCode(mvarRow(mvarFieldName).GetType) = TypeCode.DBNull Then
                                Return 0
                            Else
                                ValueInteger = CShort(mvarRow(mvarFieldName))
                                Return ValueInteger
                            End If
                        Case declaresSDE.SE_INTEGER_TYPE
                            If Type.GetTypeCode(mvarRow(mvarFieldName).GetType) = TypeCode.DBNull Then
                                Return 0
                            Else
                                ValueLong = CInt(mvarRow(mvarFieldName))
                                Return ValueLong
                            End If
                        Case declaresSDE.SE_FLOAT_TYPE
                            If Type.GetTypeCode(mvarRow(mvarFieldName).GetType) = TypeCode.DBNull Then
                                Return 0.0
                            Else
                                ValueSingle = CSng(mvarRow(mvarFieldName))
                                Return ValueSingle
                            End If
                        Case declaresSDE.SE_DOUBLE_TYPE
                            If Type.GetTypeCode(mvarRow(mvarFieldName).GetType) = TypeCode.DBNull Then
                                Return 0.0
                            Else
                                ValueDouble = CDbl(mvarRow(mvarFieldName))
                                Return ValueDouble
                            End If
                    End Select

                    ' Reached only for a type code not listed above, and returns Nothing.
                    Exit Property
                End If

                Dim nvalor As Integer
                Dim i As Integer

                Select Case mvarFieldType
                    Case declaresSDE.SE_STRING_TYPE
                        ' The getter's return code is kept in nvalor; -1004 makes the property
                        ' return the Integer 0, not an empty string.
                        nvalor = declaresSDE.SE_stream_get_string(mvarStream, mvarNCampo, ValueString(0))

                        If nvalor = -1004 Then
                            Return 0
                        Else
                            Value = ""
                            ' Bytes are appended as one char each until the first zero byte; for
                            ' example, bytes 65, 66, 0 give "AB".
                            For i = 0 To 199
                                If ValueString(i) = 0 Then
                                    Exit For
                                End If
                                Value = Value & Convert.ToChar(ValueString(i))
                            Next i
                            ' i ends at the zero byte's index, or at 200 if none of the first 200
                            ' bytes is zero. A value of 199 or more raises a ShowError message
                            ' box, yet the text read so far is still returned by the Exit Property
                            ' below.
                            If i >= 199 Then
                                ShowError("Campo.Value - 8888 - ERROR N >= 199 (Case SE_STRING_TYPE) - Campo.Value")
                            End If
                        End If
                    Case declaresSDE.SE_SMALLINT_TYPE
                        nvalor = declaresSDE.SE_stream_get_smallint(mvarStream, mvarNCampo, ValueInteger)
                        ' A return code of -114 makes the code read the same column again with the
                        ' integer getter and return that Integer instead of a Short; the
                        ' SE_INTEGER_TYPE case does the reverse.
                        If nvalor = -114 Then
                            nvalor = declaresSDE.SE_stream_get_integer(mvarStream, mvarNCampo, ValueLong)
                            If nvalor = -1004 Then
                                Return 0
                            Else
                                Return ValueLong
                            End If
                        Else
                            If nvalor = -1004 Then
                                Return 0
                            Else
                                Return ValueInteger
                            End If

                        End If
                    Case declaresSDE.SE_INTEGER_TYPE
                        nvalor = declaresSDE.SE_stream_get_integer(mvarStream, mvarNCampo, ValueLong)
                        If nvalor = -114 Then
                            nvalor = declaresSDE.SE_stream_get_smallint(mvarStream, mvarNCampo, ValueInteger)
                            If nvalor = -1004 Then
                                Return 0
                            Else
                                Return ValueInteger
                            End If
                        Else
                            If nvalor = -1004 Then
                                Return 0
                            Else
                                Return ValueLong
                            End If
                        End If

                    Case declaresSDE.SE_FLOAT_TYPE
                        nvalor = declaresSDE.SE_stream_get_float(mvarStream, mvarNCampo, ValueSingle)
                        If nvalor = -1004 Then
                            Return 0.0
                        Else
                            Return ValueSingle
                        End If
                    Case declaresSDE.SE_DOUBLE_TYPE
                        nvalor = declaresSDE.SE_stream_get_double(mvarStream, mvarNCampo, ValueDouble)
                        If nvalor = -1004 Then
                            Return 0.0
                        Else
                            Return ValueDouble
                        End If
                End Select

                ' Returns whatever was assigned to Value, which is Nothing when the type code
                ' matches no case.
                Exit Property
            Catch ex As Exception
                ' Any exception is reported in a message box through ShowError, and the getter
                ' then returns Nothing.
                ShowError("Campo.Value.Get")
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Records the stream handle and column number that the stream path of Value reads from; it
    ''' reads nothing itself.
    ''' </summary>
    Friend Function BindOutputColumn(ByVal rem_stream As Integer, ByVal nCampo As Short) As Integer

        Try
            mvarNCampo = nCampo
            mvarStream = rem_stream
        Catch ex As Exception
            ShowError("Campo.BindOutputColumn")
        End Try
    End Function
    ''' <summary>
    ''' Passing a row switches Value to reading from that row; passing Nothing switches it back to
    ''' the stream.
    ''' </summary>
    Friend Sub setRow(Row As DataRow)
        mvarRow = Row
    End Sub

End Class
