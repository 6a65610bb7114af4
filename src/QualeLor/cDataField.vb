''' <summary>
''' Holds one typed value that a producer writes with Update and consumers read with Data, and
''' tracks whether it has been read since the last write. Update stores the value and marks it
''' Valid. It then fills the field's single DataUpdateEventArgs with the value's text and the
''' current Stale and ConsumeCount, and raises DataUpdate. Only after the handlers return does it
''' clear Stale and reset the count. Data sets Stale and adds one to ConsumeCount on every call,
''' while Peek reads without touching either. ToString returns the overriding text when it is not
''' blank and otherwise reads through Data. The shared IsEqual compares two values of any listed
''' primitive type by parsing their text.
''' </summary>
Public Class cDataField(Of t)

    ''' <summary>
    ''' Replaces the value in ToString while it holds non-blank text; the empty default lets
    ''' ToString fall through to the stored value.
    ''' </summary>
    Private _OverridingValue As String = ""
    Public ReadOnly Property OverridingValue As String
        Get
            Return _OverridingValue
        End Get
    End Property

    ''' <summary>
    ''' Picks a comparison by the text of the type argument's name, parses both values' ToString
    ''' text as that type and compares them with the matching private overload. Any type not listed,
    ''' such as DateTime, returns False even for equal values.
    ''' </summary>
    Public Shared Function IsEqual(Of t2)(ByVal Value1 As t2, ByVal Value2 As t2) As Boolean
        Dim Result As Boolean = False
        Dim TypeName As String = GetType(t2).ToString()
        ' For a nullable argument the name is "System.Nullable`1[System.Int32]", so the text
        ' between the brackets, "System.Int32", is used. A plain Int32 has no brackets and keeps
        ' "System.Int32".
        Dim StartPos As Integer = TypeName.IndexOf("[")
        Dim EndPos As Integer = TypeName.IndexOf("]")

        Dim DataType As String = TypeName
        If (StartPos >= 0 AndAlso EndPos > StartPos) Then
            DataType = TypeName.Substring(StartPos + 1, EndPos - StartPos - 1)
        End If
        Select Case DataType

            Case GetType(Single).ToString
                ' An empty nullable gives empty text, which the Parse calls here and below reject
                ' with an exception, not a False result.
                Result = cDataField(Of t2).IsEqual(Single.Parse(Value1.ToString), Single.Parse(Value2.ToString))
            Case GetType(Double).ToString
                Result = cDataField(Of t2).IsEqual(Double.Parse(Value1.ToString), Double.Parse(Value2.ToString))
            Case GetType(Decimal).ToString
                Result = cDataField(Of t2).IsEqual(Decimal.Parse(Value1.ToString), Decimal.Parse(Value2.ToString))
            Case GetType(Byte).ToString
                Result = cDataField(Of t2).IsEqual(Byte.Parse(Value1.ToString), Byte.Parse(Value2.ToString))
            Case GetType(Int16).ToString
                Result = cDataField(Of t2).IsEqual(Int16.Parse(Value1.ToString), Int16.Parse(Value2.ToString))
            Case GetType(Int32).ToString
                Result = cDataField(Of t2).IsEqual(Int32.Parse(Value1.ToString), Int32.Parse(Value2.ToString))
            Case GetType(Int64).ToString
                Result = cDataField(Of t2).IsEqual(Int64.Parse(Value1.ToString), Int64.Parse(Value2.ToString))

            Case GetType(UInt16).ToString
                Result = cDataField(Of t2).IsEqual(UInt16.Parse(Value1.ToString), UInt16.Parse(Value2.ToString))
            Case GetType(UInt32).ToString
                Result = cDataField(Of t2).IsEqual(UInt32.Parse(Value1.ToString), UInt32.Parse(Value2.ToString))
            Case GetType(UInt64).ToString
                Result = cDataField(Of t2).IsEqual(UInt64.Parse(Value1.ToString), UInt64.Parse(Value2.ToString))

            Case GetType(Char).ToString
                Result = cDataField(Of t2).IsEqual(Char.Parse(Value1.ToString), Char.Parse(Value2.ToString))
            Case GetType(String).ToString
                ' Strings skip parsing. Convert.ToString turns a Nothing value into text without
                ' throwing.
                Result = cDataField(Of t2).IsEqual(Convert.ToString(Value1), Convert.ToString(Value2))
            Case GetType(Boolean).ToString
                Result = cDataField(Of t2).IsEqual(Boolean.Parse(Value1.ToString), Boolean.Parse(Value2.ToString))
            Case Else
                Result = False

        End Select

        Return Result
    End Function
    Private Shared Function IsEqual(ByVal Value1 As Single, ByVal Value2 As Single) As Boolean
        Return Value1 = Value2
    End Function
    Private Shared Function IsEqual(ByVal Value1 As Double, ByVal Value2 As Double) As Boolean
        Return Value1 = Value2
    End Function
    Private Shared Function IsEqual(ByVal Value1 As Decimal, ByVal Value2 As Decimal) As Boolean
        Return Value1 = Value2
    End Function

    Private Shared Function IsEqual(ByVal Value1 As Byte, ByVal Value2 As Byte) As Boolean
        Return Value1 = Value2
    End Function
    Private Shared Function IsEqual(ByVal Value1 As Short, ByVal Value2 As Short) As Boolean
        Return Value1 = Value2
    End Function
    Private Shared Function IsEqual(ByVal Value1 As Integer, ByVal Value2 As Integer) As Boolean
        Return Value1 = Value2
    End Function
    Private Shared Function IsEqual(ByVal Value1 As Long, ByVal Value2 As Long) As Boolean
        Return Value1 = Value2
    End Function

    Private Shared Function IsEqual(ByVal Value1 As UShort, ByVal Value2 As UShort) As Boolean
        Return Value1 = Value2
    End Function
    Private Shared Function IsEqual(ByVal Value1 As UInteger, ByVal Value2 As UInteger) As Boolean
        Return Value1 = Value2
    End Function
    Private Shared Function IsEqual(ByVal Value1 As ULong, ByVal Value2 As ULong) As Boolean
        Return Value1 = Value2
    End Function

    Private Shared Function IsEqual(ByVal Value1 As Char, ByVal Value2 As Char) As Boolean
        Return Value1 = Value2
    End Function
    Private Shared Function IsEqual(ByVal Value1 As String, ByVal Value2 As String) As Boolean
        Return Value1 = Value2
    End Function

    Private Shared Function IsEqual(ByVal Value1 As Boolean, ByVal Value2 As Boolean) As Boolean
        Return Value1 = Value2
    End Function

    Public ReadOnly Property Identifier As String
    ''' <summary>
    ''' One args instance is built per field and passed to every DataUpdate raise, filled each
    ''' time with the value just stored and the field's state.
    ''' </summary>
    Private DataUpdateStorage As DataUpdateEventArgs
    Public Event DataUpdate(ByVal sender As Object, ByVal e As DataUpdateEventArgs)


    ''' <summary>
    ''' Leaves the value at the default of t, with Stale True and Valid False until the first
    ''' Update. The args object takes the same Identifier.
    ''' </summary>
    Public Sub New(ByVal mIdentifier As String)
        _Identifier = mIdentifier
        DataUpdateStorage = New DataUpdateEventArgs(Identifier)
    End Sub

    ''' <summary>
    ''' The initial value is stored without marking the field Valid or raising DataUpdate, so
    ''' callers that wait for Valid still wait for a real Update.
    ''' </summary>
    Public Sub New(ByVal mIdentifier As String, ByVal mVariable As t)
        _Identifier = mIdentifier
        DataUpdateStorage = New DataUpdateEventArgs(Identifier)
        _Data = mVariable
    End Sub

    Private _Data As t
    ''' <summary>
    ''' Starts True, so a field that was never written counts as already read.
    ''' </summary>
    Private _Stale As Boolean = True
    ''' <summary>
    ''' Counts Data reads since the last Update that completed without an exception.
    ''' </summary>
    Private _ConsumeCount As Integer = 0
    Private _Valid As Boolean = False

    ''' <summary>
    ''' Returns to the constructed state except for Identifier, the overriding text and event
    ''' subscribers. The stored value becomes the default of t, not any initial value given to the
    ''' constructor.
    ''' </summary>
    Public Function Reset() As Boolean
        Try
            _Data = Nothing
            _Stale = True
            _ConsumeCount = 0
            _Valid = False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public ReadOnly Property Stale As Boolean
        Get
            Return _Stale
        End Get
    End Property
    Public ReadOnly Property ConsumeCount As Integer
        Get
            Return _ConsumeCount
        End Get
    End Property

    ''' <summary>
    ''' Every call counts as a consumption, including the calls made from ToString and from Update
    ''' itself.
    ''' </summary>
    Public Function Data() As t
        _Stale = True
        _ConsumeCount += 1

        Return _Data
    End Function
    ''' <summary>
    ''' Reads without changing Stale or ConsumeCount.
    ''' </summary>
    Public Function Peek() As t
        Return _Data
    End Function

    Public Sub ClearOverridingValue()
        _OverridingValue = ""
    End Sub
    Public Sub SetOverridingValue(ByVal Value As String)
        _OverridingValue = Value
    End Sub

    ''' <summary>
    ''' Returns whether the store and event succeeded, together with the value read back afterwards.
    ''' </summary>
    Public Function Update(ByVal mValue As t) As Tuple(Of Boolean, t)
        ' Reading through Data marks the field Stale and adds one to ConsumeCount before the new
        ' value is stored. The event therefore reports Stale True and one more than the callers'
        ' reads: after two reads it reports 3.
        Dim UpdateResult As New Tuple(Of Boolean, t)(False, Data)
        Try
            _Data = mValue
            _Valid = True
            ' Value types never take the Nothing branch; a Nothing string is passed on as Nothing.
            DataUpdateStorage.Update(If(mValue Is Nothing, Nothing, mValue.ToString()), Stale, ConsumeCount)
            RaiseEvent DataUpdate(Me, DataUpdateStorage)

            UpdateResult = New Tuple(Of Boolean, t)(True, Data)
        Catch ex As Exception
            UpdateResult = New Tuple(Of Boolean, t)(False, Data)
            Return UpdateResult
        End Try

        ' These reset only after every handler returns, so handlers see the counts from before the
        ' update.
        _Stale = False
        _ConsumeCount = 0
        Return UpdateResult
    End Function

    Public ReadOnly Property Valid As Boolean
        Get
            Return _Valid
        End Get
    End Property

    ''' <summary>
    ''' Formatting a non-null value calls Data twice. An Int32 field holding 5 returns "5" and
    ''' ConsumeCount rises by 2. A Nothing string returns "".
    ''' </summary>
    Public Overrides Function ToString() As String
        If (String.IsNullOrWhiteSpace(OverridingValue)) Then
            If (Data() Is Nothing) Then
                Return ""
            Else
                Return Data.ToString()
            End If
        Else
            Return OverridingValue
        End If
    End Function

End Class
