' Defines the mnemonics of a servo text protocol (commands, queries, configuration and factory
' actions) and parses a single query reply into a token. GetTokens first matches the "*" reply
' marker, a one-to-three-digit servo ID and the rest of the line. It then walks three parallel
' shared tables in order: reply token, value pattern and raw-comma flag. The first token that
' appears in the rest and whose pattern matches becomes a cToken holding the ID, the identifier
' and the value text, plus the value's integer form.
Imports System.Text.RegularExpressions

Public Class cProtocol

#Region "Constants"
    Private Const CST_OUTPUT_INFO As Boolean = False
#End Region 'Constants

#Region "Constants Terminal"

#Region "Protocol"
    ''' <summary>
    ''' This is the same enum value that GetTokens declares as the default for its Protocol
    ''' argument.
    ''' </summary>
    Public Const CST_PROTOCOL_TYPE_DEFAULT As eProtocolType = eProtocolType.Daldarel2017Q4

    Public Const CST_COMMAND_IDENTIFIER As String = "#"
    ''' <summary>
    ''' Must stay at index 0 of Protocol_QueryReply_Tokens. GetTokens puts a backslash before it in
    ''' the pattern because "*" is a regex quantifier.
    ''' </summary>
    Public Const CST_QUERY_REPLY_IDENTIFIER As String = "*"

    Public Const CST_PROTOCOL_ACTION_POSITION As String = "D"
    Public Const CST_PROTOCOL_ACTION_POSITION_RELATIVE As String = "MD"
    Public Const CST_PROTOCOL_ACTION_ROTATION_RPM As String = "WR"
    Public Const CST_PROTOCOL_ACTION_LIMP As String = "L"
    Public Const CST_PROTOCOL_ACTION_HOLD As String = "H"
    Public Const CST_PROTOCOL_ACTION_STIFFNESS As String = "AS"
    Public Const CST_PROTOCOL_ACTION_LED As String = "LED"
    ' NEW COMMANDS
    Public Const CST_PROTOCOL_ACTION_RESET As String = "RESET"

#Region "Query"
    Public Const CST_PROTOCOL_QUERY_SESSION As String = "0"
    Public Const CST_PROTOCOL_QUERY_CONFIG As String = "1"
    Public Const CST_PROTOCOL_QUERY_ID As String = "QID"
    Public Const CST_PROTOCOL_QUERY_MODEL As String = "QMS"
    Public Const CST_PROTOCOL_QUERY_MODEL_NUMBER As String = "QM"
    Public Const CST_PROTOCOL_QUERY_FIRMWARE As String = "QF"
    Public Const CST_PROTOCOL_QUERY_POSITION_DEG As String = "QD"
    Public Const CST_PROTOCOL_QUERY_SPEED_DEG As String = "QWD"
    Public Const CST_PROTOCOL_QUERY_SPEED_RPM As String = "QWR"
    Public Const CST_PROTOCOL_QUERY_MAX_SPEED_DEG As String = "QSD"
    Public Const CST_PROTOCOL_QUERY_MAX_SPEED_RPM As String = "QSR"
    Public Const CST_PROTOCOL_QUERY_VOLTAGE As String = "QV"
    Public Const CST_PROTOCOL_QUERY_CURRENT As String = "QC"
    Public Const CST_PROTOCOL_QUERY_TEMPERATURE As String = "QT"
    ''' <summary>
    ''' None of the three raw names is in the reply table. GetTokens produces QV2, QT2 and QC2 by
    ''' appending "2" to QV, QT or QC when that reply contains a comma.
    ''' </summary>
    Public Const CST_PROTOCOL_QUERY_VOLTAGE_RAW As String = "QV2"
    Public Const CST_PROTOCOL_QUERY_CURRENT_RAW As String = "QC2"
    Public Const CST_PROTOCOL_QUERY_TEMPERATURE_RAW As String = "QT2"
    Public Const CST_PROTOCOL_QUERY_STATUS As String = "Q"
    Public Const CST_PROTOCOL_QUERY_SERIAL As String = "QN"
    Public Const CST_PROTOCOL_QUERY_BAUD As String = "QB"
    Public Const CST_PROTOCOL_QUERY_POSITION_OFFSET As String = "QPO"
    Public Const CST_PROTOCOL_QUERY_ORIGIN_OFFSET As String = "QO"
    Public Const CST_PROTOCOL_QUERY_ANGULAR_RANGE As String = "QAR"
    Public Const CST_PROTOCOL_QUERY_GYRE_DIRECTION As String = "QG"
    Public Const CST_PROTOCOL_QUERY_LED_COLOR As String = "QLED"
    Public Const CST_PROTOCOL_QUERY_FIRST_POSITION_DEGREES As String = "QFD"
    Public Const CST_PROTOCOL_QUERY_STIFFNESS As String = "QAS"
    Public Const CST_PROTOCOL_QUERY_HOLDING_STIFFNESS As String = "QAH"
    Public Const CST_PROTOCOL_QUERY_ANGULAR_ACCELERATION As String = "QAA"
    Public Const CST_PROTOCOL_QUERY_ANGULAR_DECELERATION As String = "QAD"
    Public Const CST_PROTOCOL_QUERY_LED_BLINKING As String = "QLB"
    Public Const CST_PROTOCOL_QUERY_HOLDING_DELTA As String = "QHD"
    Public Const CST_PROTOCOL_QUERY_POSITION_LIMIT_ENABLE As String = "QLE"
    Public Const CST_PROTOCOL_QUERY_POSITION_LIMIT_POSITIVE As String = "QLP"
    Public Const CST_PROTOCOL_QUERY_POSITION_LIMIT_NEGATIVE As String = "QLN"
    Public Const CST_PROTOCOL_QUERY_MOTION_CONTROL As String = "QEM"
    Public Const CST_PROTOCOL_QUERY_FILTER_POSITION_COUNT As String = "QFPC"
    Public Const CST_PROTOCOL_QUERY_IPMS_ENABLE As String = "QIPE"
    Public Const CST_PROTOCOL_QUERY_TARGET_VELOCITY As String = "QVT"
    Public Const CST_PROTOCOL_QUERY_TARGET_MOTOR_RAW_PULSE As String = "QMD"
    ' NEW COMMANDS
    Public Const CST_PROTOCOL_SET_CURRENT_SOFT_LIMIT As String = "SCSL"
    Public Const CST_PROTOCOL_QUERY_CURRENT_SOFT_LIMIT As String = "QCSL"
    Public Const CST_PROTOCOL_SET_MAXIMUM_MOTOR_DUTY As String = "MMD"
    Public Const CST_PROTOCOL_QUERY_MAXIMUM_MOTOR_DUTY As String = "QMMD"
#End Region 'Query

#Region "Config"
    Public Const CST_PROTOCOL_CONFIG_ID As String = "CID"
    Public Const CST_PROTOCOL_CONFIG_BAUD As String = "CB"
    Public Const CST_PROTOCOL_CONFIG_ANGULAR_RANGE As String = "CAR"
    Public Const CST_PROTOCOL_CONFIG_OFFSET As String = "CPO"
    Public Const CST_PROTOCOL_CONFIG_ORIGIN As String = "CO"
    Public Const CST_PROTOCOL_CONFIG_MODE As String = "CRC"
    Public Const CST_PROTOCOL_CONFIG_MODE_SMART As String = "0"
    Public Const CST_PROTOCOL_CONFIG_MODE_RC_POSITION As String = "1"
    Public Const CST_PROTOCOL_CONFIG_MODE_RC_CONTINUOUS As String = "2"
    Public Const CST_PROTOCOL_CONFIG_LED As String = "CLED"
    Public Const CST_PROTOCOL_CONFIG_GYRE_DIRECTION As String = "CG"
    Public Const CST_PROTOCOL_CONFIG_FIRST_POSITION_DEGREES As String = "CFD"
    Public Const CST_PROTOCOL_CONFIG_STIFFNESS As String = "CAS"
    Public Const CST_PROTOCOL_CONFIG_HOLDING_STIFFNESS As String = "CAH"
    Public Const CST_PROTOCOL_CONFIG_ANGULAR_ACCELERATION As String = "CAA"
    Public Const CST_PROTOCOL_CONFIG_ANGULAR_DECELERATION As String = "CAD"
    Public Const CST_PROTOCOL_CONFIG_MAX_SPEED_DEG As String = "CSD"
    Public Const CST_PROTOCOL_CONFIG_MAX_SPEED_RPM As String = "CSR"
    Public Const CST_PROTOCOL_CONFIG_LED_BLINKING As String = "CLB"
    Public Const CST_PROTOCOL_CONFIG_HOLDING_DELTA As String = "CHD"
    Public Const CST_PROTOCOL_CONFIG_POSITION_LIMIT_ENABLE As String = "CLE"
    Public Const CST_PROTOCOL_CONFIG_POSITION_LIMIT_POSITIVE As String = "CLP"
    Public Const CST_PROTOCOL_CONFIG_POSITION_LIMIT_NEGATIVE As String = "CLN"
    Public Const CST_PROTOCOL_CONFIG_MOTION_CONTROL As String = "CEM"
    Public Const CST_PROTOCOL_CONFIG_FILTER_POSITION_COUNT As String = "CFPC"
    Public Const CST_PROTOCOL_CONFIG_IPMS_ENABLE As String = "CIPE"
#End Region 'Config

#Region "Factory"
    Public Const CST_PROTOCOL_FACTORY_UPDATE As String = "UPDATE"
    Public Const CST_PROTOCOL_FACTORY_DEFAULT As String = "DEFAULT"
    Public Const CST_PROTOCOL_FACTORY_CONFIRM As String = "CONFIRM"
    Public Const CST_PROTOCOL_FACTORY_SERIAL_LOW As String = "CN"
    Public Const CST_PROTOCOL_FACTORY_SERIAL_HIGH As String = "CNH"
    Public Const CST_PROTOCOL_FACTORY_OFFSET As String = "FACTORYOFFSET"
#End Region 'Factory

    ''' <summary>
    ''' Entry i pairs with entry i of the two tables below, so all three must keep the same length
    ''' and order (45 entries). Order decides the winner: a longer token must come before any
    ''' shorter token it contains, e.g. QFPC before QFP, QCSL before QC, QMMD before QM, and bare Q
    ''' last. Entries after index 0 go into the pattern unescaped, so they must hold no regex
    ''' metacharacters.
    ''' </summary>
    Private Shared Protocol_QueryReply_Tokens As String() = {CST_QUERY_REPLY_IDENTIFIER,
                                                    CST_PROTOCOL_QUERY_ORIGIN_OFFSET, CST_PROTOCOL_QUERY_ANGULAR_RANGE, CST_PROTOCOL_QUERY_GYRE_DIRECTION, CST_PROTOCOL_QUERY_LED_COLOR, ' NEW COMMANDS
                                                    CST_PROTOCOL_QUERY_MAX_SPEED_RPM, ' STIFFNESS
                                                    CST_PROTOCOL_QUERY_STIFFNESS, CST_PROTOCOL_QUERY_HOLDING_STIFFNESS,
                                                    CST_PROTOCOL_QUERY_ANGULAR_RANGE, CST_PROTOCOL_QUERY_SPEED_DEG, CST_PROTOCOL_QUERY_SPEED_RPM,
                                                    CST_PROTOCOL_QUERY_MAX_SPEED_DEG, CST_PROTOCOL_QUERY_MAX_SPEED_RPM,
                                                    CST_PROTOCOL_QUERY_ANGULAR_ACCELERATION, CST_PROTOCOL_QUERY_ANGULAR_DECELERATION,
                                                    CST_PROTOCOL_QUERY_ID, CST_PROTOCOL_QUERY_POSITION_OFFSET,
                                                    CST_PROTOCOL_QUERY_HOLDING_DELTA, CST_PROTOCOL_QUERY_TARGET_VELOCITY, CST_PROTOCOL_QUERY_TARGET_MOTOR_RAW_PULSE,
                                                    CST_PROTOCOL_QUERY_POSITION_LIMIT_ENABLE, CST_PROTOCOL_QUERY_POSITION_LIMIT_NEGATIVE, CST_PROTOCOL_QUERY_POSITION_LIMIT_POSITIVE, CST_PROTOCOL_QUERY_MOTION_CONTROL,
                                                    CST_PROTOCOL_QUERY_FILTER_POSITION_COUNT, CST_PROTOCOL_QUERY_IPMS_ENABLE,
                                                    "QFP", CST_PROTOCOL_QUERY_FIRST_POSITION_DEGREES, "QDT", CST_PROTOCOL_QUERY_ORIGIN_OFFSET, "QP", CST_PROTOCOL_QUERY_POSITION_DEG,
                                                    CST_PROTOCOL_QUERY_BAUD, CST_PROTOCOL_QUERY_GYRE_DIRECTION, CST_PROTOCOL_QUERY_MODEL, CST_PROTOCOL_QUERY_SERIAL,
                                                    CST_PROTOCOL_QUERY_FIRMWARE, CST_PROTOCOL_QUERY_LED_BLINKING, ' NEW COMMANDS
                                                    CST_PROTOCOL_QUERY_CURRENT_SOFT_LIMIT, CST_PROTOCOL_QUERY_MAXIMUM_MOTOR_DUTY,
                                                    CST_PROTOCOL_QUERY_VOLTAGE, CST_PROTOCOL_QUERY_TEMPERATURE, CST_PROTOCOL_QUERY_CURRENT, CST_PROTOCOL_QUERY_MODEL_NUMBER, CST_PROTOCOL_QUERY_STATUS}
    ''' <summary>
    ''' Entry 0 matches the servo ID. The others match the value after the token: optional minus
    ''' plus digits, or free text for QFP, QFD and QMS. The single-group "(\d+)" for QLB gives a
    ''' three-group match, so no sign is read for it.
    ''' </summary>
    Private Shared Protocol_QueryReply_Data As String() = {"(\d{1,3})",
                                                "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)", ' NEW COMMANDS
                                                    "(\-?)(\d+)", ' STIFFNESS
                                                    "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(.*)", "(\-?)(.*)", "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(.*)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\d+)", ' NEW COMMANDS
                                                    "(\-?)(\d+)", "(\-?)(\d+)",
                                                    "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)", "(\-?)(\d+)"}
    ''' <summary>
    ''' True only at indices 40 to 42 (QV, QT, QC). The loop in GetTokens starts at index 1, so
    ''' entry 0 only keeps the tables aligned.
    ''' </summary>
    Private Shared Protocol_QueryReply_RawComma As Boolean() = {False, ' "*"
                                              False, False, False, False, ' NEW COMMANDS
                                                                False, ' STIFFNESS
                                                                False, False,
                                                                False, False, False,
                                                                False, False,
                                                                False, False,
                                                                False, False,
                                                                False, False, False,
                                                                False, False, False, False,
                                                                False, False,
                                                                False, False, False, False, False, False,
                                                                False, False, False, False,
                                                                False, False, ' NEW COMMANDS
                                                                False, False,
                                                                True, True, True, False, False}
#End Region 'Protocol
#End Region 'Constants Terminal

#Region "Structure"
    Public Enum eProtocolType
        Daldarel2017Q4
        Daldarel2017Q2
    End Enum

    ''' <summary>
    ''' One parsed reply: servo ID, matched identifier (possibly with "2" appended), value text and
    ''' its integer form.
    ''' </summary>
    Public Class cToken
        Public Property ID As Integer
        Public Property Identifier As String
        Public Property [Value] As String
        ''' <summary>
        ''' Set to Integer.MinValue when Value is not an integer, e.g. the free-text value of a QMS
        ''' reply, so callers can tell a missing number from a real zero.
        ''' </summary>
        Public Property ValueInt As Integer

        Public Sub New(mID As Integer, mIdentifier As String, mValue As String)
            ID = mID
            Identifier = mIdentifier
            Value = mValue
            ' TryParse writes 0 into ValueInt on failure, so the sentinel has to be assigned
            ' afterwards.
            If Not Integer.TryParse(Value, ValueInt) Then
                ValueInt = Integer.MinValue
            End If
        End Sub

        Public Function ToOriginal() As String
            ' Rebuilds reply-style text: ID 5, identifier QD and value -45 give "*5QD-45". A raw
            ' token with identifier QV2 and value 12 gives "*3QV212" rather than the comma form
            ' that was received.
            Return String.Format("*{0}{1}{2}", ID, Identifier, Value)
        End Function

        Public Overrides Function ToString() As String
            ' Diagnostic form, e.g. "5:QD[-45]".
            Return String.Format("{0}:{1}[{2}]", ID.ToString, Identifier, Value)
        End Function
    End Class
#End Region 'Structure

#Region "Enum"
    Public Enum eLED_Color
        Black = 0
        Red = 1
        Green = 2
        Blue = 3
        Cyan = 4
        Yellow = 5
        Magenta = 6
        White = 7
    End Enum
#End Region 'Enum

#Region "Function"
    ''' <summary>
    ''' Returns an empty list or a list with exactly one token, because every AddLast is followed by
    ''' Exit For. Every failure path only writes a console message and falls through to return the
    ''' list.
    ''' </summary>
    Public Shared Function GetTokens(Data As String, Optional Protocol As eProtocolType = eProtocolType.Daldarel2017Q4) As LinkedList(Of cToken)
        Dim rawID As Integer = -1
        Dim rawToken_All As String = ""
        Dim rawValue As String = ""
        Dim rtn As New LinkedList(Of cToken)
        Dim regx As Regex
        Dim matches As MatchCollection

        ' Builds "(?i)(\*)(\d{1,3})(.*)". It is unanchored, so text before the first "*" is
        ' skipped and only the first match is used. For "*5QD-45", group 2 is "5" and group 3 is
        ' "QD-45".
        regx = New Regex("(?i)(\" & Protocol_QueryReply_Tokens(0) & ")" & Protocol_QueryReply_Data(0) & "(.*)")
        matches = regx.Matches(Data)
        If matches.Count > 0 Then
            ' Groups.Count comes from the pattern (whole match, marker, ID, rest), so it is 4
            ' whenever a match exists, whatever the input.
            If matches.Item(0).Groups.Count = 4 Then
                ' The ID is at most three digits. In "*1234QD10" the ID is 123 and the rest
                ' becomes "4QD10", which still contains QD.
                If Integer.TryParse(matches.Item(0).Groups(2).Value, rawID) Then
                    rawToken_All = matches.Item(0).Groups.Item(3).Value
                    ' Scans tokens in table order. A token that is contained in the rest but whose
                    ' pattern fails does not stop the scan, so a later, shorter token such as Q
                    ' can still match.
                    For i = 1 To Protocol_QueryReply_Tokens.GetUpperBound(0)
                        ' The Contains test is case-sensitive even though the patterns use (?i),
                        ' so a token reaches its regex only if it appears in upper case.
                        If rawToken_All.Contains(Protocol_QueryReply_Tokens(i)) Then
                            ' Only QV, QT and QC take this branch, and only when a comma appears
                            ' anywhere in the rest. The pattern is the same as in the plain
                            ' branch; just the identifier differs.
                            If Protocol_QueryReply_RawComma(i) AndAlso rawToken_All.Contains(",") Then
                                regx = New Regex("(?i)(" & Protocol_QueryReply_Tokens(i) & ")" & Protocol_QueryReply_Data(i))
                                matches = regx.Matches(rawToken_All)
                                If matches.Count > 0 Then
                                    ' For "*3QV12,345" the digits stop at the comma, so the value
                                    ' is "12" and the identifier becomes "QV2".
                                    rawValue = matches.Item(0).Groups(2).Value
                                    ' Two-group value patterns give four groups, and their sign
                                    ' and digits are joined. The QLB pattern gives three, so only
                                    ' its digits are kept.
                                    If matches.Item(0).Groups.Count = 4 Then
                                        rawValue &= matches.Item(0).Groups.Item(3).Value
                                    End If
                                    rtn.AddLast(New cToken(rawID, matches.Item(0).Groups.Item(1).Value & "2", rawValue))
                                    Exit For
                                End If
                            Else
                                ' Worked case "*5QD-45": no earlier token is contained in "QD-45",
                                ' so QD (index 31) is tried. Group 1 is "QD", group 2 is "-" and
                                ' group 3 is "45", giving the token 5, QD, "-45" with ValueInt
                                ' -45.
                                regx = New Regex("(?i)(" & Protocol_QueryReply_Tokens(i) & ")" & Protocol_QueryReply_Data(i))
                                matches = regx.Matches(rawToken_All)
                                If matches.Count > 0 Then
                                    rawValue = matches.Item(0).Groups(2).Value
                                    If matches.Item(0).Groups.Count = 4 Then
                                        rawValue &= matches.Item(0).Groups.Item(3).Value
                                    End If
                                    rtn.AddLast(New cToken(rawID, matches.Item(0).Groups.Item(1).Value, rawValue))
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                Else
                    ' Resets the ID before logging. The list stays empty and is returned as such.
                    rawID = -1
                    Console.WriteLine("ERR :: Data received with no proper servo ID :: Data = " & Data)
                End If
            Else
                Console.WriteLine("ERR :: [groups != 3; count = " & matches.Item(0).Groups.Count.ToString & "] :: Data received with no proper query reply identifier Or servo ID :: Data = " & Data)
            End If
        Else
            Console.WriteLine("ERR :: [count <= 0; count = " & matches.Count.ToString & "] :: Data received with no proper query reply identifier Or servo ID :: Data = " & Data)
        End If

        ' Catches every path that added nothing: no "*" with an ID, or no table token that both
        ' appears in the rest and matches its pattern.
        If rtn.Count <= 0 Then
            Console.WriteLine("ERR :: No tokens were found :: Count = " & rtn.Count.ToString)
        End If
        Return rtn
    End Function
#End Region 'Function

End Class
