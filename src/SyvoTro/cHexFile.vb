''' <summary>
''' Reader for Intel Hex files
''' </summary>
Public Class cHexFile

    ''' <summary>
    ''' Collection of all records from the HEX file
    ''' </summary>
    Public Records As New LinkedList(Of cRecord)

    ''' <summary>
    ''' Collections of all memory blocks in the HEXfile
    ''' </summary>
    Public MemoryBlocks As New LinkedList(Of cMemoryBlock)

    ''' <summary>
    ''' Lowest address, accross all the file
    ''' </summary>
    Private _LowestAddress As Integer = 0

    ''' <summary>
    ''' Smallest absolute address holding data over all memory blocks, set at the end of
    ''' ParseRecords. It reads Integer.MaxValue when no block received any data, because that is the
    ''' starting value of the scan.
    ''' </summary>
    Public ReadOnly Property LowestAddress As Integer
        Get
            Return _LowestAddress
        End Get
    End Property

    ''' <summary>
    ''' Highest address, accross all the file
    ''' </summary>
    Private _HighestAddress As Integer = 0

    ''' <summary>
    ''' Largest absolute address holding data over all blocks, also set by ParseRecords. It stays 0
    ''' when nothing was inserted.
    ''' </summary>
    Public ReadOnly Property HighestAddress As Integer
        Get
            Return _HighestAddress
        End Get
    End Property

    ''' <summary>
    ''' True when the text constructor met at least one line that did not parse as a valid record.
    ''' The constructor that takes ready records leaves it False.
    ''' </summary>
    Private _FoundInvalidRecords As Boolean = False

    Public ReadOnly Property FoundInvalidRecords As Boolean
        Get
            Return _FoundInvalidRecords
        End Get
    End Property


    ''' <summary>
    ''' Get one instance of cRecord based on a single line of text
    ''' </summary>
    Public Shared Function GetRecord(ByVal RecordLine As String) As cRecord
        ' The cRecord constructor stores parse problems in RecordState instead of throwing, so a
        ' returned object may still be invalid and callers should check IsValid. Nothing is
        ' returned only when construction itself throws.
        Dim mCurrentRecord As cRecord = Nothing
        Try
            mCurrentRecord = New cRecord(RecordLine)
        Catch ex As Exception
            mCurrentRecord = Nothing
        End Try
        Return mCurrentRecord
    End Function


    ''' <summary>
    ''' Split a blob of text in lines
    ''' </summary>
    Public Shared Function GetRecordLines(ByVal Blob As String) As LinkedList(Of String)
        Dim RecordLines As LinkedList(Of String) = Nothing
        Try
            ' LF and CRLF are both turned into single CR before splitting. For example, "A" CR LF
            ' "B" becomes "A" CR CR "B", then "A" CR "B", giving two lines. Empty entries, such as
            ' the one after a trailing line break, are not taken as records.
            RecordLines = New LinkedList(Of String)(Blob.Replace(vbLf, vbCr).Replace(vbCr & vbCr, vbCr).Split({vbCr}, StringSplitOptions.RemoveEmptyEntries))
        Catch ex As Exception
            ' A null Blob makes Replace throw and ends here with Nothing. The list overload of
            ' GetRecords then returns Nothing as well.
            Return Nothing
        End Try
        Return RecordLines
    End Function

    ''' <summary>
    ''' Get records out of an arry with Hex codes
    ''' </summary>
    ''' <param name="RecordLines">Collection of strings</param>
    Public Shared Function GetRecords(ByVal RecordLines As LinkedList(Of String), ByRef FoundInvalidRecords As Boolean, Optional ByVal KeepInvalidRecords As Boolean = False) As LinkedList(Of cRecord)
        ' Each line becomes a cRecord. With KeepInvalidRecords set, invalid ones stay in the list
        ' at their original position so a caller can inspect RecordState; otherwise they are
        ' dropped. In both modes the ByRef flag reports whether any line failed, and it is cleared
        ' first so a True passed in by the caller does not survive.
        Dim mRecords As New LinkedList(Of cRecord)
        Dim mCurrentRecord As cRecord
        Try
            FoundInvalidRecords = False
            If Not (RecordLines Is Nothing) Then
                If KeepInvalidRecords Then
                    For Each Line As String In RecordLines
                        mCurrentRecord = New cRecord(Line)
                        mRecords.AddLast(mCurrentRecord)
                        If Not (mCurrentRecord.IsValid) Then
                            FoundInvalidRecords = True
                        End If
                    Next
                Else
                    For Each Line As String In RecordLines
                        mCurrentRecord = New cRecord(Line)
                        If (mCurrentRecord.IsValid) Then
                            mRecords.AddLast(mCurrentRecord)
                        Else
                            FoundInvalidRecords = True
                        End If
                    Next
                End If
            Else
                ' A missing list yields Nothing, not an empty list, so callers can tell no input
                ' apart from no valid lines.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return mRecords
    End Function

    ''' <summary>
    ''' Convert Blob of text (blob originating from a file) into blocks of data to be loaded on SS of Trains
    ''' </summary>
    Public Shared Function GetRecords(ByVal Blob As String, ByRef FoundInvalidRecords As Boolean, Optional ByVal KeepInvalidRecords As Boolean = False) As LinkedList(Of cRecord)
        Dim mRecords As New LinkedList(Of cRecord)
        Try
            ' Null text gives Nothing from GetRecordLines, which the list overload maps to Nothing
            ' in turn.
            mRecords = GetRecords(GetRecordLines(Blob), FoundInvalidRecords, KeepInvalidRecords)
        Catch ex As Exception
            Return Nothing
        End Try
        Return mRecords
    End Function

    ''' <summary>
    ''' Instantation using blob of text IE: File
    ''' </summary>
    Public Sub New(ByVal Blob As String)
        ' Invalid lines are discarded here because KeepInvalidRecords is False, so Records holds
        ' only valid records. The loss is reported only through FoundInvalidRecords.
        Dim mFoundInvalidRecords As Boolean = False
        Records = GetRecords(Blob, mFoundInvalidRecords, False)
        _FoundInvalidRecords = mFoundInvalidRecords
        ParseRecords()
    End Sub

    ''' <summary>
    ''' Instantiation using pre-processed records
    ''' </summary>
    Public Sub New(ByVal mRecords As LinkedList(Of cRecord))
        ' The list reference is stored as given, so later changes the caller makes to it are
        ' visible through Records. FoundInvalidRecords is set to False without checking the states
        ' of the records.
        Records = mRecords
        _FoundInvalidRecords = False
        ParseRecords()
    End Sub

    ''' <summary>
    ''' Walks the records in list order and keeps the upper address from the last Extended Linear
    ''' Address record in BaseAddress. Each Data record is placed into a memory block, creating or
    ''' growing 64 KiB blocks as needed. Both constructors call it after Records is set, since it
    ''' fills MemoryBlocks and the overall address range from that list.
    ''' </summary>
    Private Sub ParseRecords()
        Dim BaseAddress As Integer = 0
        Dim mCurrentMemoryBlock As cMemoryBlock
        ' Byte count of the most recent Data record. It sizes the probe record that
        ' FollowsExistingBlock uses when a new base address arrives, so the new segment can be
        ' matched to a block that already reaches it.
        Dim LastByteCount As Integer = 0
        'Group and splice all records into memory blocks for processing
        For Each mCurrentRecord As cRecord In Records
            Select Case mCurrentRecord.RecordType
                Case cRecord.eRecordType.Data
                    LastByteCount = mCurrentRecord.ByteCount
                    'There could be a single active memory block in which we'll insert code meant for this device
                    'Based on current records, create all potentially active memory blocks
                    '... Is there an open Memory Block to which this record can be appended ?
                    '... If not create a new memory block and save
                    If FitsExistingMemoryBlock(BaseAddress, mCurrentRecord) Is Nothing Then
                        ' FitsExistingMemoryBlock inserts the record itself when it finds a block,
                        ' so nothing more happens in that case. Otherwise a block is created that
                        ' starts exactly at the record's absolute address, and the record is
                        ' inserted there. Example: BaseAddress 0x10000 and Address 0x0100 give a
                        ' block spanning 0x10100 to 0x200FF.
                        mCurrentMemoryBlock = CreateMemoryBlock(BaseAddress, mCurrentRecord)
                        MemoryBlocks.AddLast(mCurrentMemoryBlock)
                        'This procedure as a more generic guard as to wether or not the record can be inserted
                        mCurrentMemoryBlock.InsertRecord(BaseAddress, mCurrentRecord)
                    End If
                    'We should now have a working memory block in which to append the record


                Case cRecord.eRecordType.ExtendedLinearAddress
                    ' GetAddressOffset turns the record's two data bytes into the upper 16 bits of
                    ' later addresses. For example, data 00 FE gives 0x00FE0000, and every
                    ' following Data record adds its 16-bit Address to it.
                    BaseAddress = mCurrentRecord.GetAddressOffset
                    ' A probe of LastByteCount bytes at the new base address is checked against
                    ' existing blocks, which may be extended by 64 KiB forward or backward to
                    ' reach it. Only when no block covers it is a fresh block opened.
                    mCurrentMemoryBlock = FollowsExistingBlock(BaseAddress, LastByteCount)
                    If mCurrentMemoryBlock Is Nothing Then
                        ' The new block starts at BaseAddress plus this extended address record's
                        ' own Address field.
                        mCurrentMemoryBlock = CreateMemoryBlock(BaseAddress, mCurrentRecord)
                        MemoryBlocks.AddLast(mCurrentMemoryBlock)
                    End If

                    'We have a base address and we'll "pre-populate" the next memory block
                Case cRecord.eRecordType.EndOfFile
                    ' Lines after the End Of File record are not processed, even if more records
                    ' follow in the list.
                    Exit For
                Case Else
                    'Discard those
            End Select
        Next

        'Compute lowest and highest address for all memory blocks
        _LowestAddress = Integer.MaxValue
        _HighestAddress = 0
        ' The scan starts from Integer.MaxValue and 0 so the first block with data replaces both
        ' values. Blocks that received no data keep those same initial values and so never change
        ' the result.
        For Each mCurrentBlock As cMemoryBlock In MemoryBlocks
            If mCurrentBlock.LowestAddress < LowestAddress Then
                _LowestAddress = mCurrentBlock.LowestAddress
            End If
            If mCurrentBlock.HighestAddress > HighestAddress Then
                _HighestAddress = mCurrentBlock.HighestAddress
            End If
        Next

    End Sub

    ''' <summary>
    ''' Gather total block size
    ''' </summary>
    Public Function GetTotalBlockSize() As Integer
        ' Sums each block's span from its lowest to its highest written address. Gaps inside a
        ' block count, unused space after the highest address does not, and a block without data
        ' adds 0.
        GetTotalBlockSize = 0
        For Each mCurrentBlock As cMemoryBlock In MemoryBlocks
            GetTotalBlockSize += mCurrentBlock.GetBlockSize
        Next
    End Function

    ''' <summary>
    ''' The block starts at the record's absolute address, BaseAddress plus its 16-bit Address,
    ''' rather than at a 64 KiB boundary.
    ''' </summary>
    Private Function CreateMemoryBlock(ByVal BaseAddress As Integer, ByVal Record As cRecord) As cMemoryBlock
        Return New cMemoryBlock(BaseAddress + Record.Address)
    End Function

    ''' <summary>
    ''' Tries each block in list order and returns the first one that took the record. A block is
    ''' first offered the record as it is. If the record lies within 64 KiB past the block's end, or
    ''' 64 KiB before its start, the block grows by 64 KiB in that direction and is offered the
    ''' record again. The growth happens before the second insert, so the block stays enlarged even
    ''' when that insert fails.
    ''' </summary>
    Private Function FitsExistingMemoryBlock(ByVal BaseAddress As Integer, ByVal Record As cRecord) As cMemoryBlock
        For Each mCurrentMemoryBlock As cMemoryBlock In MemoryBlocks
            If mCurrentMemoryBlock.InsertRecord(BaseAddress, Record) Then
                Return mCurrentMemoryBlock
            ElseIf mCurrentMemoryBlock.IsInRange_ForwardExtension(BaseAddress, Record) Then
                mCurrentMemoryBlock.Extend(False)
                If mCurrentMemoryBlock.InsertRecord(BaseAddress, Record) Then
                    Return mCurrentMemoryBlock
                Else
                    'Cannot fit the record - for some reason
                End If
            ElseIf mCurrentMemoryBlock.IsInRange_BackwardsExtension(BaseAddress, Record) Then
                mCurrentMemoryBlock.Extend(True)
                If mCurrentMemoryBlock.InsertRecord(BaseAddress, Record) Then
                    Return mCurrentMemoryBlock
                Else
                    'Cannot fit the record - for some reason
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a probe at absolute address BaseAddress spanning LastByteCount bytes and passes base
    ''' 0, because the probe's Address already holds the full address. Example: a block spanning
    ''' 0x0000 to 0xFFFF, BaseAddress 0x10000 and LastByteCount 16 give a probe from 0x10000 to
    ''' 0x1000F. The probe fails the plain range test but fits forward, so the block is extended to
    ''' 0x1FFFF and returned.
    ''' </summary>
    Public Function FollowsExistingBlock(ByVal BaseAddress As Integer, ByVal LastByteCount As Integer) As cMemoryBlock
        Dim mRecord As cRecord = New cRecord(BaseAddress, LastByteCount)
        For Each mCurrentMemoryBlock As cMemoryBlock In MemoryBlocks
            If mCurrentMemoryBlock.IsInRange(0, mRecord) Then
                Return mCurrentMemoryBlock
            ElseIf mCurrentMemoryBlock.IsInRange_ForwardExtension(0, mRecord) Then
                mCurrentMemoryBlock.Extend(False)
                Return mCurrentMemoryBlock
            ElseIf mCurrentMemoryBlock.IsInRange_BackwardsExtension(0, mRecord) Then
                mCurrentMemoryBlock.Extend(True)
                Return mCurrentMemoryBlock
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' The default -1, or any value at or above InvalidInternalUseOnly, means no filter, and
    ''' ByteCount is totalled over all records. Otherwise only records of the given type are
    ''' counted, for example Data to get the payload size.
    ''' </summary>
    Public Function GetBytesInRecords(Optional ByVal RecordType As cRecord.eRecordType = -1) As Integer
        GetBytesInRecords = 0
        If (RecordType < 0) OrElse (RecordType >= cRecord.eRecordType.InvalidInternalUseOnly) Then
            For Each mCurrentRecord As cRecord In Records
                GetBytesInRecords += mCurrentRecord.ByteCount
            Next
        Else
            For Each mCurrentRecord As cRecord In Records
                If mCurrentRecord.RecordType = RecordType Then
                    GetBytesInRecords += mCurrentRecord.ByteCount
                End If
            Next
        End If

    End Function


    ''' <summary>
    ''' Debug summary showing the total used span, the invalid flag and the record and block counts,
    ''' followed on a new line by the overall address range in hex.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return [String].Format("cHexFile [{0}] :: ; InvalidRecords={1}; Records={2}; MemoryBlocks={3}; {4}Low=0x{5:X}; High=0x{6:X}", GetTotalBlockSize, FoundInvalidRecords, Records.Count, MemoryBlocks.Count, vbCrLf, LowestAddress, HighestAddress)
    End Function

    Public Class cRecord
        ''' <summary>
        ''' Builds a probe for range checks rather than a parsed line. It has an address and a
        ''' length but no Data, its type is InvalidInternalUseOnly, and its state stays
        ''' Invalid_InstantiationNotCompleted, so IsValid is False and GetAddressOffset returns 0.
        ''' </summary>
        Public Sub New(ByVal mBaseAddress As Integer, ByVal mByteCount As Integer)
            RecordState = eRecordState.Invalid_InstantiationNotCompleted
            Address = mBaseAddress
            ByteCount = mByteCount
            RecordType = eRecordType.InvalidInternalUseOnly

        End Sub

        ''' <summary>
        ''' Parses one line in Intel Hex layout: start code, byte count, 16-bit address, type, data
        ''' and checksum, each as hex digits. Parsing stops at the first failed check and leaves a
        ''' state naming it, and any exception is stored as Invalid_UnexpectedException instead of
        ''' propagating. Only a line that passes every check ends as Valid.
        ''' </summary>
        Public Sub New(ByVal Line As String)
            RecordState = eRecordState.Invalid_InstantiationNotCompleted
            Try
                RecordLine_STR = Line
                'Does the line start with the right code ?
                '... Is line null or empty ?
                If String.IsNullOrWhiteSpace(Line) Then
                    RecordState = eRecordState.Invalid_LineNullOrWhiteSpace
                    Exit Sub
                ElseIf Line.Length < CST_RECORD_LENGTH_MIN Then
                    RecordState = eRecordState.Invalid_LineShorterThanMinimum
                    Exit Sub
                Else
                    'Parse the line
                    StartCode_STR = Line.Substring(CST_RECORD_POS_START_CODE, 1)
                    ByteCount_STR = Line.Substring(CST_RECORD_POS_BYTE_COUNT, 2)
                    Address_STR = Line.Substring(CST_RECORD_POS_ADDRESS, 4)
                    RecordType_STR = Line.Substring(CST_RECORD_POS_RECORD_TYPE, 2)
                    ' The checksum is read from the last two characters, because its position
                    ' depends on the data length.
                    Checksum_STR = Line.Substring(Line.Length + CST_RECORD_POS_CHECKSUM, 2)
                End If


                ' The first character must be the colon. Leading spaces are not skipped, so an
                ' indented line fails here.
                If String.Equals(StartCode_STR, CST_RECORD_START_CODE) = False Then
                    RecordState = eRecordState.Invalid_StartCode
                    Exit Sub
                End If


                'Is byte count ok (IE: parsable) ?
                If Integer.TryParse(ByteCount_STR, CST_HEX_NUMBERS, CST_DEFAULT_CULTURE, ByteCount) = False Then
                    RecordState = eRecordState.Invalid_ConversionByteCount
                    Exit Sub
                Else
                    'Does the total length of the string correspond to what we expect
                    If Line.Length = CST_RECORD_LENGTH_MIN + (2 * ByteCount) Then
                        '... Good question
                    Else
                        ' The length must be exactly 11 characters plus two hex digits per data
                        ' byte. For example, byte count 02 requires 15 characters, as in
                        ' :0200000400FEFC. Trailing spaces are not trimmed by GetRecordLines, so
                        ' they cause a rejection here.
                        RecordState = eRecordState.Invalid_LineLengthWrongForByteCount
                        Exit Sub
                    End If
                End If

                ' -------------------------------------------------------------------
                'Parse the data block before address can throw off our checksum
                '... Byte count + Address + Record Type + Data
                Dim Agg As Integer
                Dim Index As Integer
                ' Data bytes are parsed first, and their sum seeds Agg, the running total for the
                ' checksum test below. A byte count of 0 leaves Data as Nothing and the total at
                ' 0.
                If ByteCount > 0 Then
                    Data_STR = Line.Substring(CST_RECORD_POS_DATA, 2 * ByteCount)
                    ReDim Data(0 To ByteCount - 1)
                    For Index = 0 To Data.GetUpperBound(0)
                        If Integer.TryParse(Data_STR.Substring(Index * 2, 2), CST_HEX_NUMBERS, CST_DEFAULT_CULTURE, Agg) = False Then
                            RecordState = eRecordState.Invalid_ByteConversionIssue
                            Exit Sub
                        End If
                        Data(Index) = Agg
                    Next
                    Agg = Data.Sum
                Else
                    Agg = 0
                End If


                'Parseable Address ?
                If Integer.TryParse(Address_STR, CST_HEX_NUMBERS, CST_DEFAULT_CULTURE, Address) = False Then
                    RecordState = eRecordState.Invalid_ConversionAddress
                    Exit Sub
                End If

                'Record type parseable ?
                If Integer.TryParse(RecordType_STR, CST_HEX_NUMBERS, CST_DEFAULT_CULTURE, RecordType) = False Then
                    RecordState = eRecordState.Invalid_ConversionRecordType
                    Exit Sub
                End If

                'Checksum parseable ?
                If Integer.TryParse(Checksum_STR, CST_HEX_NUMBERS, CST_DEFAULT_CULTURE, Checksum) = False Then
                    RecordState = eRecordState.Invalid_ConversionChecksum
                    Exit Sub
                End If


                'Verify checksum
                ' C7 = 07 + FFFE + 04 + EA
                Agg += ByteCount + ((Address >> 8) And &HFF) + (Address And &HFF) + RecordType + Checksum

                ' The record is accepted when the sum of all its bytes, checksum included, is a
                ' multiple of 256. For :0200000400FEFC the sum is 02+00+00+04+00+FE = 0x104;
                ' adding FC gives 0x200, and 0x200 mod 0x100 = 0.
                If (Agg Mod CST_RECORD_CHECKSUM) = 0 Then
                    'Checksum match
                Else
                    RecordState = eRecordState.Invalid_Checksum
                    Exit Sub
                End If

                RecordState = eRecordState.Valid
            Catch ex As Exception
                RecordState = eRecordState.Invalid_UnexpectedException
            End Try
        End Sub

        ''' <summary>
        ''' Set by the line constructor. Valid is the only success value, and each other member
        ''' names the step at which parsing stopped.
        ''' </summary>
        Public Enum eRecordState
            Valid = 0
            Invalid_InstantiationNotCompleted
            Invalid_LineNullOrWhiteSpace
            Invalid_LineShorterThanMinimum
            Invalid_StartCode
            Invalid_ConversionByteCount
            Invalid_LineLengthWrongForByteCount
            Invalid_ByteConversionIssue
            Invalid_ConversionAddress
            Invalid_ConversionRecordType
            Invalid_ConversionChecksum
            Invalid_Checksum
            Invalid_UnexpectedException
        End Enum

        ''' <summary>
        ''' Filled only in the constructors. Fields for steps after the failing one keep their
        ''' default of 0 or Nothing.
        ''' </summary>
        Public ReadOnly RecordState As eRecordState
        Public ReadOnly ByteCount As Integer
        Public ReadOnly Address As Integer
        Public ReadOnly RecordType As eRecordType
        Public ReadOnly Data() As Integer
        Public ReadOnly Checksum As Integer
        ''' <summary>
        ''' Original record at the origin of this class
        ''' </summary>
        Public ReadOnly RecordLine_STR As String
        Public ReadOnly StartCode_STR As String
        Public ReadOnly ByteCount_STR As String
        Public ReadOnly Address_STR As String
        Public ReadOnly RecordType_STR As String
        Public ReadOnly Data_STR As String
        Public ReadOnly Checksum_STR As String

        ''' <summary>
        ''' Positions follow the Intel Hex layout. The checksum position is negative because it is
        ''' counted back from the end of the line, and CST_RECORD_CHECKSUM is the modulus of the
        ''' checksum test.
        ''' </summary>
        Public Const CST_RECORD_LENGTH_MIN As Integer = 11
        Public Const CST_RECORD_START_CODE As String = ":"
        Public Const CST_RECORD_CHECKSUM As Integer = &H100
        Public Shared ReadOnly CST_HEX_NUMBERS As Globalization.NumberStyles = Globalization.NumberStyles.HexNumber
        ''' <summary>
        ''' A fixed culture keeps hex parsing independent of the machine's regional settings.
        ''' </summary>
        Public Shared ReadOnly CST_DEFAULT_CULTURE As IFormatProvider = New Globalization.CultureInfo("en-US")
        Public Const CST_RECORD_POS_START_CODE As Integer = 0
        Public Const CST_RECORD_POS_BYTE_COUNT As Integer = 1
        Public Const CST_RECORD_POS_ADDRESS As Integer = 3
        Public Const CST_RECORD_POS_RECORD_TYPE As Integer = 7
        Public Const CST_RECORD_POS_DATA As Integer = 9
        Public Const CST_RECORD_POS_CHECKSUM As Integer = -2


        ''' <summary>
        ''' Values match the Intel Hex type field. InvalidInternalUseOnly marks probe records and is
        ''' the upper limit used by GetBytesInRecords.
        ''' </summary>
        Public Enum eRecordType
            Data = 0
            EndOfFile = 1
            ExtendedSegmentAddress = 2
            StartSegmentAddress = 3
            ExtendedLinearAddress = 4
            StartLinearAddress = 5
            InvalidInternalUseOnly = 6
        End Enum

        Public Function IsValid() As Boolean
            Return (RecordState = eRecordState.Valid)
        End Function


        ''' <summary>
        ''' Only valid Extended Linear Address records yield an offset: their two data bytes form
        ''' the upper 16 bits of the address, so 00 FE becomes 0x00FE0000. Any other record returns
        ''' 0, so using its result as a base changes nothing.
        ''' </summary>
        Public Function GetAddressOffset() As Integer
            If (RecordType = eRecordType.ExtendedLinearAddress) AndAlso (IsValid()) Then
                Return ((Data(0) << 8) + Data(1)) << 16
                'Address offset = FF FE(FE00,FFFE
            Else
                Return 0
            End If
        End Function

        Public Function StartAddress(ByVal BaseAddress As Integer) As Integer
            ' Address holds only the low 16 bits from the line, and adding BaseAddress gives the
            ' absolute location.
            Return BaseAddress + Address
        End Function

        ''' <summary>
        ''' Inclusive last address covered. For example, 16 bytes at Address 0x20 with base 0x10000
        ''' end at 0x1002F. A record with no data ends where it starts, so range checks still treat
        ''' it as one address.
        ''' </summary>
        Public Function EndAddress(ByVal BaseAddress As Integer) As Integer
            If ByteCount > 0 Then
                Return BaseAddress + Address + ByteCount - 1
            Else
                Return StartAddress(BaseAddress)
            End If
        End Function


        Public Overrides Function ToString() As String
            Select Case RecordType
                Case eRecordType.EndOfFile
                    Return [String].Format("cRecord [{0}] :: Checksum={1}; RecordType={2}; ", RecordState, Checksum, RecordType)
                Case eRecordType.ExtendedLinearAddress
                    Return [String].Format("cRecord [{0}] :: Address offset={1}; Checksum={2}; RecordType={3}; ", RecordState, GetAddressOffset, Checksum, RecordType)
                Case Else
                    Return [String].Format("cRecord [{0}] :: ByteCount={1}; Address={2}; Checksum={3}; RecordType={4}; ", RecordState, ByteCount, Address, Checksum, RecordType)
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Holds the byte image starting at StartingAddress, first 64 KiB and then growing in 64 KiB
    ''' steps through Extend. LowestAddress and HighestAddress track only the addresses actually
    ''' written, apart from the allocated size.
    ''' </summary>
    Public Class cMemoryBlock
        Private _StartingAddress As Integer

        Public ReadOnly Property StartingAddress As Integer
            Get
                Return _StartingAddress
            End Get
        End Property

        Private _Size As Integer = CST_MEMBLK_DEFAULT_SIZE

        Public ReadOnly Property Size As Integer
            Get
                Return _Size
            End Get
        End Property

        ''' <summary>
        ''' Index i holds the value at address StartingAddress + i, and unwritten positions stay 0.
        ''' </summary>
        Private Bytes(0 To CST_MEMBLK_DEFAULT_SIZE - 1) As Integer

        Public Const CST_MEMBLK_DEFAULT_SIZE As Integer = 65536
        ''' <summary>
        ''' Lowest address in use
        ''' </summary>
        Private _LowestAddress As Integer = Integer.MaxValue

        Public ReadOnly Property LowestAddress As Integer
            Get
                Return _LowestAddress
            End Get
        End Property

        ''' <summary>
        ''' Highest address in use
        ''' </summary>
        Private _HighestAddress As Integer = 0

        Public ReadOnly Property HighestAddress As Integer
            Get
                Return _HighestAddress
            End Get
        End Property

        ''' <summary>
        ''' A block that received no data still has Integer.MaxValue above 0 and so reports 0.
        ''' </summary>
        Public Function GetBlockSize() As Integer
            If LowestAddress > HighestAddress Then
                Return 0
            Else
                Return HighestAddress - LowestAddress + 1
            End If
        End Function

        Public Sub New(ByVal mStartingAddress As Integer)
            _StartingAddress = mStartingAddress
        End Sub

        ''' <summary>
        ''' Reallocates Bytes 64 KiB larger. Backwards, the old content moves to offset 65536 and
        ''' StartingAddress drops by 65536, so each byte keeps its absolute address; forwards, only
        ''' the end moves. Example: a block at 0x10000 extended backwards starts at 0x0000, and its
        ''' old first byte sits at index 0x10000.
        ''' </summary>
        Public Sub Extend(Optional ByVal Backwards As Boolean = False)
            Dim Agg(0 To Bytes.Length + CST_MEMBLK_DEFAULT_SIZE - 1) As Integer
            If Backwards Then
                Array.Copy(Bytes, Bytes.GetLowerBound(0), Agg, CST_MEMBLK_DEFAULT_SIZE, Bytes.Length)
                _StartingAddress -= CST_MEMBLK_DEFAULT_SIZE
            Else
                Array.Copy(Bytes, Bytes.GetLowerBound(0), Agg, 0, Bytes.Length)
            End If
            _Size += CST_MEMBLK_DEFAULT_SIZE
            Bytes = Agg
        End Sub

        ''' <summary>
        ''' Copies the record's data into Bytes at offset BaseAddress + Address - StartingAddress
        ''' and widens the written range. A record outside the block returns False with no change. A
        ''' record whose Data is Nothing, as with byte count 0, makes the copy throw, and the method
        ''' returns False.
        ''' </summary>
        Public Function InsertRecord(ByVal BaseAddress As Integer, ByVal Record As cRecord) As Boolean
            InsertRecord = False
            If (IsInRange(BaseAddress, Record)) Then
                Try
                    Array.Copy(Record.Data, Record.Data.GetLowerBound(0), Bytes, BaseAddress - StartingAddress + Record.Address, Record.ByteCount)
                    If Record.StartAddress(BaseAddress) < LowestAddress Then
                        _LowestAddress = Record.StartAddress(BaseAddress)
                    End If
                    If Record.EndAddress(BaseAddress) > HighestAddress Then
                        _HighestAddress = Record.EndAddress(BaseAddress)
                    End If
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            Else
            End If
            Return False
        End Function

        ''' <summary>
        ''' True when the record's whole span lies within the allocated range, StartingAddress to
        ''' EndAddress, whether or not those addresses already hold data.
        ''' </summary>
        Public Function IsInRange(ByVal BaseAddress As Integer, ByVal Record As cRecord) As Boolean
            If (Record.StartAddress(BaseAddress) >= StartingAddress) AndAlso (Record.EndAddress(BaseAddress) <= EndAddress()) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Same test with the end allowed up to 64 KiB past the current end, which is the range
        ''' after one forward Extend.
        ''' </summary>
        Public Function IsInRange_ForwardExtension(ByVal BaseAddress As Integer, ByVal Record As cRecord) As Boolean
            If (Record.StartAddress(BaseAddress) >= StartingAddress) AndAlso (Record.EndAddress(BaseAddress) <= EndAddress() + CST_MEMBLK_DEFAULT_SIZE) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Same test with the start allowed down to 64 KiB before StartingAddress, which is the
        ''' range after one backward Extend. The end must still lie within the current block.
        ''' </summary>
        Public Function IsInRange_BackwardsExtension(ByVal BaseAddress As Integer, ByVal Record As cRecord) As Boolean
            If (Record.StartAddress(BaseAddress) >= StartingAddress - CST_MEMBLK_DEFAULT_SIZE) AndAlso (Record.EndAddress(BaseAddress) <= EndAddress()) Then
                Return True
            Else
                Return False
            End If
        End Function


        ''' <summary>
        ''' Address just past the allocated range. For example, start 0x10000 with size 0x10000
        ''' gives 0x20000.
        ''' </summary>
        Public Function NextAddress() As Integer
            Return StartingAddress + Size
        End Function

        ''' <summary>
        ''' Inclusive last allocated address, one below NextAddress.
        ''' </summary>
        Public Function EndAddress() As Integer
            Return StartingAddress + Size - 1
        End Function

        Public Overrides Function ToString() As String
            Return [String].Format("cMemoryBlock [{0}] :: Start=0x{1:X}; Low=0x{2:X}; High=0x{3:X}", Size, StartingAddress, LowestAddress, HighestAddress)
        End Function

    End Class


End Class
