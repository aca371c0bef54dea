' Runs a small vending screen over an MDB coin changer and bill validator, reached through a
' native interface library. Loading the form finds and opens the interface, checks which devices
' answer, reads their setup and status, then enables acceptance and starts a timer. Each tick
' polls both devices, turns coin and bill events into per-type counts and a running total, and
' enables each item button the total covers. An item button or a changer cancel status disables
' acceptance, pays change through dispense commands and clears the deposit. A countdown on later
' ticks then re-enables acceptance, and all of these steps share the form's fields.
Imports System.Runtime.InteropServices


Public Class Form1

    'Definition

    Private Const BUF_SIZE As Int32 = 100
    Private Const FIFO_SIZE As Int32 = 100

    ''' <summary>
    ''' Status codes returned by the interface functions. Only MDB_IF_OK is ever tested, so any
    ''' other value counts as failure.
    ''' </summary>
    Private Const MDB_IF_OK As Int32 = 0
    Private Const MDB_IF_INVALID_HANDLE As Int32 = 1
    Private Const MDB_IF_IO_ERROR As Int32 = 2
    Private Const MDB_IF_INVALID_PARAMETER As Int32 = 3
    Private Const MDB_IF_NO_RESPONSE As Int32 = 4
    Private Const MDB_IF_OTHER_ERROR As Int32 = 5
    Private Const MDB_IF_NG As Int32 = 6
    Private Const MDB_IF_BUSY As Int32 = 7

    ''' <summary>
    ''' ScanIF fills this with the interface name, and its first byte decides whether OpenIF is
    ''' tried. VB bounds are inclusive, so it holds 11 bytes.
    ''' </summary>
    Public comPort(10) As Byte
    ''' <summary>
    ''' Handle from OpenIF, passed to every later command and to CloseIF. When the open fails no
    ''' device is marked present, so no command uses it.
    ''' </summary>
    Dim ifHndl As Int64

    ''' <summary>
    ''' Set once at load from whether the device's presence command succeeded. Every later command
    ''' to a device is guarded by its flag, so a device that fails at load is never used.
    ''' </summary>
    Dim existsCM As Int32
    Dim existsBV As Int32

    ''' <summary>
    ''' Set True when an enable command succeeds and False when a disable succeeds. A failed command
    ''' leaves the old value.
    ''' </summary>
    Dim enableCM As Int32
    Dim enableBV As Int32

    ''' <summary>
    ''' Credit totals rebuilt by CalcCoins and CalcBills after each deposit event. The tick adds
    ''' them into TotalDeposit.
    ''' </summary>
    Dim TotalCoinAccepted As Int32
    Dim TotalBillAccepted As Int32

    ''' <summary>
    ''' Per-type deposit counts for the current sale, indexed by the low nibble of the poll event
    ''' byte (0 to 15). They are cleared by AcceptCash and after each sale or cancel.
    ''' </summary>
    Dim CoinsDeposited(16) As Int32
    Dim BillsDeposited(16) As Int32
    Dim TotalDeposit As Int32
    ''' <summary>
    ''' Last total shown. The tick refreshes the display and buttons only when TotalDeposit differs
    ''' from it, and CancelVend does nothing while it is 0.
    ''' </summary>
    Dim PTotalDeposit As Int32
    Dim Change As Int32

    ''' <summary>
    ''' Cheapest and dearest item prices, computed at load. Reaching the minimum shows the prompt,
    ''' and reaching the maximum stops acceptance.
    ''' </summary>
    Dim MaxItemAmount As Int32
    Dim MinimumItemAmount As Int32
    ''' <summary>
    ''' Prices in the same units as the credit totals. They are displayed divided by
    ''' BillScalingFactor, so 135 shows as $1.35 with the preset 100.
    ''' </summary>
    Const Item1_Amount As Int32 = 50
    Const Item2_Amount As Int32 = 135
    Const Item3_Amount As Int32 = 350

    ''' <summary>
    ''' Number of timer ticks the countdown counts after a sale before acceptance is re-enabled.
    ''' </summary>
    Const BlankTime As Int32 = 10
    ''' <summary>
    ''' True after a dispense command has been sent. The next coin poll without a payout-busy status
    ''' clears it and starts the countdown.
    ''' </summary>
    Dim PayingFlag As Boolean
    ''' <summary>
    ''' Counts ticks while BlankTimerEnable is True. AcceptCash and DeacceptCash clear the enable
    ''' flag, which stops the count.
    ''' </summary>
    Dim BlankTimer As Int32
    Dim BlankTimerEnable As Boolean

    ' Coin Setup Information

    Public ChangerFeatureLevel As Byte       ' MDB Changer Feature Level
    Public ChangerCurrencyCode As UInt16       ' Country / Currency Code
    Public CoinScalingFactor As Byte         ' Scaling Factor
    Public CoinDecimalPlaces As Byte         ' Decimal Places
    Public CoinTypeRouting As UInt16        ' Coin Type Routing avairable from Firmware Version 6
    ''' <summary>
    ''' Credit per coin type, read from setup bytes 7 to 22. CalcCoins multiplies it by
    ''' CoinScalingFactor, and PayChange searches it to choose the coin type to dispense.
    ''' </summary>
    Public CoinTypeCredit(16) As Byte   ' Coin Type Credit

    ' Tube Status Information
    Public TubeFullStatus As UInt16        ' Bit-encoded : Bit– 15 (MSB) ... Bit – 0 (LSB)
    Public CoinsDispensedManually(16) As Byte   ' Coins Dispensed Manually

    'Poll Information
    Public CoinsInTube(16) As Byte      ' Number of Coins
    Public ChangerStatus As Byte           ' Changer Status
    Public ChangerSlug As Byte             ' Number of Slug deposited

    ' Bill Validator Setup Information
    Public BillValiFeatureLevel As Byte      ' Bill Validator Feature Level
    Public BillValiCurrencyCode As UInt16      ' Country / Currency Code
    ''' <summary>
    ''' Preset to 100 so that prices and totals can display before any validator setup arrives.
    ''' ParseDataBillSetup overwrites it with setup bytes 3 and 4.
    ''' </summary>
    Public BillScalingFactor As UInt16 = 100      ' Scaling Factor
    Public BillDecimalPlaces As Byte        ' Decimal Places
    Public BillStackerCapability As UInt16    ' Stacker Capacity
    Public BillSecurityLevels As UInt16      ' Security Levels
    Public BillEscrowCapability As Byte     ' Escrow/No Escrow capability
    ''' <summary>
    ''' Credit per bill type. CalcBills multiplies it by BillScalingFactor, so a zero entry gives
    ''' that type no credit.
    ''' </summary>
    Public BillTypeCredit(16) As Byte   ' Bill Type Credit
    Public BillSecurity(2) As Byte       ' Bill Security 

    ' Stacker Status Info
    Public StackerFullStatus As UInt16     ' Bit-encoded : Bit – 15 (MSB) ... Bit – 0 (LSB)

    ' Cash Limit Info
    Public BillsStacked(16) As Int32  ' Bill Stacked
    ''' <summary>
    ''' Raised when a bill enters escrow and lowered when it is stacked or returned. Each entry
    ''' therefore follows the bills of that type still held in escrow.
    ''' </summary>
    Public BillsAccepted(16) As Int32 ' Bill Accepted
    Public BillsReturned(16) As Int32 ' Bill Returned

    ' Validator Status Info
    Public BillValiStatus As Byte

    '============================================================================================

    'Function Definition

    'Scan Interface

    <DllImport("bvcmmdb_dll.dll", EntryPoint:="MDB_IF_ScanInterface", ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function ScanIF(ByVal comPort As Byte()) As Int32

    End Function

    'Open Interface

    <DllImport("bvcmmdb_dll.dll", EntryPoint:="MDB_IF_OpenInterface", ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function OpenIF(ByVal comPort As Byte(), ByRef mdbIfHandle As Int32) As Int32

    End Function

    'Close Interface

    <DllImport("bvcmmdb_dll.dll", EntryPoint:="MDB_IF_CloseInterface", ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function CloseIF(ByVal mdbIfHandle As Int32) As Int32

    End Function

    'Execute MDB Command

    <DllImport("bvcmmdb_dll.dll", EntryPoint:="MDB_IF_ExecCommand", ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function ExecCommand(ByVal mdbIfHandle As Int32, ByVal pucCommand As Byte(), ByVal iCommandLength As Int32, ByVal pucReceiveBuffer As Byte(), ByRef piReceiveBufferSize As Int32) As Int32

    End Function

    'Line Reset

    <DllImport("bvcmmdb_dll.dll", EntryPoint:="MDB_IF_LineReset", ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function LnReset(ByVal mdbIfHandle As Int32) As Int32

    End Function

    'Get DLL Version

    <DllImport("bvcmmdb_dll.dll", EntryPoint:="MDB_IF_GetVersion", ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetVersion(ByVal mdbIfHandle As Int32, ByVal pucBuffer As Byte(), ByVal iBufferSize As Int32) As Int32

    End Function

    '============================================================================================

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Opens the interface, finds the devices, reads their setup, works out the price range,
        ' enables acceptance and starts polling. The setup step must come before the price labels
        ' and before any deposit, because it fills the credit tables and the scaling factor they
        ' use.
        Dim status, cmd_len As Int32
        Dim buf(BUF_SIZE) As Byte
        Dim recv_len As Int32

        ' Nothing assigned to an Int32 gives 0.
        enableBV = Nothing
        enableCM = Nothing
        Label9.Text = "Accepting Cash"

        Dim dblItem1, dblItem2, dblItem3 As Decimal

        '=============================================================
        'Open Interface

        status = ScanIF(comPort)

        ' 67 is the ASCII code of 'C', so OpenIF is tried only when the scanned name begins with
        ' that letter. Otherwise no device is marked present and the timer polls nothing.
        If (comPort(0) = 67) Then
            ' COM Port
            status = OpenIF(comPort, ifHndl)
            If status = MDB_IF_OK And ifHndl <> 0 Then
                ' Check Devices existence (Cashless is not used)
                buf(0) = 1
                ' One buffer carries both the command and the reply. recv_len goes in as the room
                ' available and comes back as the reply length, so both are reset before every
                ' call.
                cmd_len = 1
                recv_len = BUF_SIZE
                status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
                ' In MDB, 0x08 is the changer reset and 0x30 the bill validator reset. A device
                ' counts as present when its reset succeeds. The status of the command before it
                ' is not checked.
                buf(0) = &H8
                cmd_len = 1
                recv_len = BUF_SIZE
                status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
                If (status = MDB_IF_OK) Then
                    existsCM = True
                Else
                    existsCM = False
                End If
                buf(0) = &H30
                cmd_len = 1
                recv_len = BUF_SIZE
                status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
                If status = MDB_IF_OK Then
                    existsBV = True
                Else
                    existsBV = False
                End If
            End If
        End If

        ' Blocks the calling thread for three seconds between the resets and the setup exchange.
        Threading.Thread.Sleep(3000)

        '===========================================================
        'Initial Data Exchange with Validators

        If (existsCM = True) Then
            ' A changer poll, with the same byte the timer uses, goes out before SETUP, and its
            ' reply is discarded.
            buf(0) = &HB
            cmd_len = 1
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            buf(0) = &H9 ' SETUP
            cmd_len = 1
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            ' ParseDataCoinSetup reads fixed offsets 0 to 22 whatever recv_len says.
            ParseDataCoinSetup(buf, recv_len) ' Save Coin Setup Information
            buf(0) = &HA ' Tube Status
            cmd_len = 1
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            ParseDataTube(buf, recv_len) ' Save Tube Status Information
        End If

        If (existsBV = True) Then
            ' A bill poll goes out before SETUP, and its reply is discarded. SETUP then sets
            ' BillScalingFactor before any price is displayed.
            buf(0) = &H33
            cmd_len = 1
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            buf(0) = &H31 ' SETUP
            cmd_len = 1
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            ParseDataBillSetup(buf, recv_len) ' Save Bill Setup Information
            buf(0) = &H36 ' Stacker
            cmd_len = 1
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            ParseDataStacker(buf, recv_len) ' Save Stacker Status Information
        End If

        ' Integer price divided by the scaling factor gives the display amount. For example, 350 /
        ' 100 = 3.50, shown as $3.50.
        dblItem1 = Item1_Amount / BillScalingFactor
        Label4.Text = "$" & dblItem1.ToString("F2")
        dblItem2 = Item2_Amount / BillScalingFactor
        Label5.Text = "$" & dblItem2.ToString("F2")
        dblItem3 = Item3_Amount / BillScalingFactor
        Label6.Text = "$" & dblItem3.ToString("F2")

        ' Minimum and maximum of the three prices, here 50 and 350. They are computed rather than
        ' fixed, so they follow any change to the constants.
        MinimumItemAmount = Item1_Amount
        If (MinimumItemAmount > Item2_Amount) Then
            MinimumItemAmount = Item2_Amount
        End If
        If (MinimumItemAmount > Item3_Amount) Then
            MinimumItemAmount = Item3_Amount
        End If
        MaxItemAmount = Item1_Amount
        If (MaxItemAmount < Item2_Amount) Then
            MaxItemAmount = Item2_Amount
        End If
        If (MaxItemAmount < Item3_Amount) Then
            MaxItemAmount = Item3_Amount
        End If

        ' Clears the deposit and enables acceptance before the timer starts polling.
        AcceptCash()

        '============================================================================================
        'Call MDB_IF
        'Timer Start

        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Reads the changer setup reply at fixed offsets: level, two-byte currency code with the high
    ''' byte first, scaling factor, decimal places, two-byte routing mask and 16 credits. For
    ''' example, bytes 0x01 and 0x02 at offsets 1 and 2 give 1 * 256 + 2 = 258.
    ''' </summary>
    Private Sub ParseDataCoinSetup(buf As Byte(), bytes As Int32)
        ChangerFeatureLevel = buf(0)
        ChangerCurrencyCode = buf(1) * 256 + buf(2)
        CoinScalingFactor = buf(3)
        CoinDecimalPlaces = buf(4)
        CoinTypeRouting = buf(5) * 256 + buf(6)
        For i As Int32 = 0 To 15
            CoinTypeCredit(i) = buf(i + 7)
        Next
    End Sub

    '============================================================================================

    Private Sub ParseDataTube(buf As Byte(), bytes As Int32)
        ' The tube-full mask comes first with the high byte first, then 16 tube counts from byte 2
        ' onward.
        TubeFullStatus = buf(0) * 256 + buf(1)
        For i As Int32 = 0 To 15
            CoinsInTube(i) = buf(i + 2)
        Next
    End Sub

    ''' <summary>
    ''' Walks the poll reply event by event, moving pos by each event's length, and leaves the last
    ''' received byte unparsed. A reply of one byte or less runs only the PayingFlag check at the
    ''' end.
    ''' </summary>
    Private Sub ParseDataCoinPoll(buf As Byte(), bytes As Int32)
        Dim pos As Int32 = 0
        Dim PayoutBusy As Boolean = False

        bytes = bytes - 1
        While bytes > 0
            ' Bit 7 set marks a manual dispense report: the low nibble is the coin type, bits 4 to
            ' 6 the count, and the next byte the coins left in that tube. For example, 0x92 means
            ' one coin of type 2.
            If (buf(pos) And &H80) = &H80 Then
                ' Manual Dispense Report
                CoinsDispensedManually(buf(pos) And &HF) = (buf(pos) And &H70) \ &H10
                CoinsInTube(buf(pos) And &HF) = buf(pos + 1)
                pos = pos + 2
                bytes = bytes - 2
            ElseIf (buf(pos) And &H40) = &H40 Then
                ' Coin Deposit Report
                Select Case (buf(pos) And &H30)
                    ' Bit 6 set marks a coin deposit: bits 4 and 5 give the route and the low
                    ' nibble the type, so 0x43 is type 3 routed to a tube. Routes 0x20 and 0x30
                    ' add no credit but still take two bytes.
                    Case &H0 ' Coin Routed To Tube
                        CoinsDeposited(buf(pos) And &HF) += 1
                        TotalCoinAccepted = CalcCoins()
                    Case &H10 ' Coin Routed To Cashbox            
                        CoinsDeposited(buf(pos) And &HF) += 1
                        TotalCoinAccepted = CalcCoins()
                End Select
                ' A deposit event is two bytes, and its second byte is stepped over unread.
                pos = pos + 2
                bytes = bytes - 2
            ElseIf (buf(pos) And &H20) = &H20 Then
                ' Number of Slug Deposited
                ChangerSlug = buf(pos) And &H1F
                ' With bit 5 as the highest set bit, the low five bits hold the slug count, and
                ' the event takes one byte.
                pos = pos + 1
                bytes = bytes - 1
            Else
                ' Changer Status
                ChangerStatus = buf(pos)
                ' Any remaining byte is a status code: 1 cancels the sale and refunds the deposit,
                ' and 2 marks a payout still running.
                If (ChangerStatus = 1) Then
                    CancelVend()
                ElseIf (ChangerStatus = 2) Then
                    PayoutBusy = True
                End If
                pos = pos + 1
                bytes = bytes - 1
            End If
        End While

        ' The countdown starts only when a poll without status 2 follows a dispense, so acceptance
        ' resumes after the payout has ended. A poll with no events also counts.
        If (PayingFlag = True) And (PayoutBusy = False) Then
            PayingFlag = False
            BlankTimer = 0
            BlankTimerEnable = True
        End If
    End Sub

    '============================================================================================

    Private Sub ParseDataBillSetup(buf As Byte(), bytes As Int32)
        ' Reads the validator setup reply at fixed offsets, with two-byte fields high byte first.
        ' Bill credits come from bytes 11 to 26, but only bytes before the last received one are
        ' used and the rest become 0. For example, with recv_len 20, types 0 to 7 come from bytes
        ' 11 to 18 and types 8 to 15 get 0.
        BillValiFeatureLevel = buf(0)
        BillValiCurrencyCode = buf(1) * 256 + buf(2)
        ' Overwrites the preset 100, and every displayed amount is divided by this value.
        BillScalingFactor = buf(3) * 256 + buf(4)
        BillDecimalPlaces = buf(5)
        BillStackerCapability = buf(6) * 256 + buf(7)
        BillSecurityLevels = buf(8) * 256 + buf(9)
        BillEscrowCapability = buf(10)
        For i As Int32 = 11 To 26
            If (i < (bytes - 1)) Then
                BillTypeCredit(i - 11) = buf(i)
            Else
                BillTypeCredit(i - 11) = 0
            End If
        Next

    End Sub

    Private Sub ParseDataStacker(buf As Byte(), bytes As Int32)
        ' Stacker status is two bytes, high byte first.
        StackerFullStatus = buf(0) * 256 + buf(1)
    End Sub

    ''' <summary>
    ''' Walks the bill poll reply one byte per event and leaves the last received byte unparsed. Bit
    ''' 7 marks a routing event, with the route in bits 4 to 6 and the bill type in the low nibble.
    ''' Any other byte is stored as validator status.
    ''' </summary>
    Private Sub ParseDataBillPoll(buf As Byte(), bytes As Int32)
        Dim status, cmd_len As Int32
        Dim buf2(BUF_SIZE) As Byte
        Dim recv_len As Int32

        Dim pos As Int32 = 0
        bytes = bytes - 1
        While bytes > 0
            If (buf(pos) And &H80) = &H80 Then
                Select Case (buf(pos) And &H70)
                    Case &H0 ' Bill Stacker
                        ' A stacked bill leaves escrow. Its credit was already counted when it
                        ' entered escrow, so the total is unchanged.
                        BillsStacked(buf(pos) And &HF) = BillsStacked(buf(pos) And &HF) + 1
                        BillsAccepted(buf(pos) And &HF) = BillsAccepted(buf(pos) And &HF) - 1
                    Case &H10 ' Escrow
                        ' A bill in escrow is credited at once, and 0x35 0x01 is sent on a
                        ' separate buffer so the reply being walked is not overwritten. In MDB
                        ' this is the escrow command that stacks the bill. For example, 0x91 adds
                        ' BillTypeCredit(1) * BillScalingFactor to the bill total.
                        BillsAccepted(buf(pos) And &HF) = BillsAccepted(buf(pos) And &HF) + 1
                        buf2(0) = &H35
                        buf2(1) = &H1
                        cmd_len = 2
                        recv_len = BUF_SIZE
                        status = ExecCommand(ifHndl, buf2, cmd_len, buf2, recv_len)
                        BillsDeposited(buf(pos) And &HF) = BillsDeposited(buf(pos) And &HF) + 1
                        TotalBillAccepted = CalcBills()
                    Case &H20 ' Bill Returned to Customer
                        ' A returned bill leaves escrow without any change to BillsDeposited, so
                        ' its credit stays in the total.
                        BillsReturned(buf(pos) And &HF) = BillsReturned(buf(pos) And &HF) + 1
                        BillsAccepted(buf(pos) And &HF) = BillsAccepted(buf(pos) And &HF) - 1
                End Select
                pos = pos + 1
                bytes = bytes - 1
            Else
                ' Bill Validator Status
                BillValiStatus = buf(pos)
                pos = pos + 1
                bytes = bytes - 1
            End If
        End While
    End Sub

    '============================================================================================

    Private Sub AcceptCash()
        ' Starts a new sale: it zeroes the deposit and the per-type counts, greys out the item
        ' buttons, and enables acceptance on the present devices. It also stops the countdown, so
        ' the tick does not call AcceptCash again.
        Dim status, cmd_len As Int32
        Dim buf(BUF_SIZE) As Byte
        Dim recv_len As Int32

        TotalDeposit = 0
        PTotalDeposit = 0
        Change = 0
        For i As Int32 = 0 To 15
            BillsDeposited(i) = 0
            CoinsDeposited(i) = 0
        Next
        Button1.Enabled = False
        Button1.BackColor = Color.DarkSlateGray
        Button2.Enabled = False
        Button2.BackColor = Color.DarkSlateGray
        Button3.Enabled = False
        Button3.BackColor = Color.DarkSlateGray

        '=============================================================
        'Start Enable for Coin Acceptance

        '=============================================================
        'Coin Changer
        If (existsCM = True) Then

            ' Coin type command. Bytes 1 and 2 enable all 16 coin types, and bytes 3 and 4 stay 0,
            ' which leaves manual dispense disabled.
            buf(0) = &HC ' COIN TYPE
            buf(1) = &HFF
            buf(2) = &HFF
            buf(3) = 0
            buf(4) = 0
            cmd_len = 5
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            If (status = MDB_IF_OK) Then
                enableCM = True
            End If

        End If

        '=============================================================
        ' Bill Validator
        Dim bill_type As UInt16
        If (existsBV = True) Then

            ' Bill type command. Bytes 1 and 2 enable all 16 bill types.
            buf(0) = &H34
            For i As Int32 = 0 To 15
                bill_type >>= 1
                If (BillTypeCredit(i) <> 0) Then
                    bill_type = bill_type Or &H8000
                End If
            Next
            ' Bytes 3 and 4 enable escrow, so every bill is reported in escrow, where it is credited.
            buf(1) = &HFF
            buf(2) = &HFF
            buf(3) = &HFF
            buf(4) = &HFF
            cmd_len = 5
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            If (status = MDB_IF_OK) Then
                enableBV = True
            End If

        End If

        BlankTimerEnable = False

    End Sub

    '============================================================================================

    Private Sub DeacceptCash()
        Dim status, cmd_len As Int32
        Dim buf(BUF_SIZE) As Byte
        Dim recv_len As Int32

        '=============================================================
        'End Enable for Coin Acceptance

        '=============================================================
        'Coin Changer
        If (existsCM = True) Then

            ' The same command with every mask byte 0, so no coin type is accepted.
            buf(0) = &HC ' COIN TYPE
            buf(1) = 0
            buf(2) = 0
            buf(3) = 0
            buf(4) = 0
            cmd_len = 5
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            If (status = MDB_IF_OK) Then
                enableCM = False
            End If

        End If

        '=============================================================
        ' Bill Validator
        Dim bill_type As UInt16
        If (existsBV = True) Then

            buf(0) = &H34
            For i As Int32 = 0 To 15
                bill_type >>= 1
                If (BillTypeCredit(i) <> 0) Then
                    bill_type = bill_type Or &H8000
                End If
            Next
            ' All-zero masks stop bill acceptance and escrow.
            buf(1) = 0
            buf(2) = 0
            buf(3) = 0
            buf(4) = 0
            cmd_len = 5
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            If (status = MDB_IF_OK) Then
                enableBV = False
            End If

        End If

        ' Stops any running countdown, so it cannot re-enable acceptance while a sale is being
        ' closed.
        BlankTimerEnable = False

    End Sub

    '============================================================================================

    Public Function CalcCoins() As Int32
        ' Rebuilds the coin credit from scratch, so it stays correct however many events a poll
        ' held. For example, 2 coins of a type with credit 5 and CoinScalingFactor 5 give 2 * 5 *
        ' 5 = 50.
        Dim i As Int32
        Dim Sum As Int32

        Sum = 0
        For i = 0 To 15
            ' Coins routed to a tube and coins routed to the cashbox both add their credit.
            If CoinsDeposited(i) <> 0 Then
                Sum = Sum + CoinsDeposited(i) * CoinTypeCredit(i) * CoinScalingFactor
            End If
        Next
        Return (Sum)
    End Function

    ''' <summary>
    ''' Works like CalcCoins for bills. For example, one bill of a type with credit 1 and scaling
    ''' factor 100 adds 100, shown as 1.00.
    ''' </summary>
    Public Function CalcBills() As Int32
        Dim i As Int32
        Dim Sum As Int32

        Sum = 0

        For i = 0 To 15
            If BillsDeposited(i) <> 0 Then
                Sum = Sum + BillsDeposited(i) * BillTypeCredit(i) * BillScalingFactor
            End If
        Next
        Return (Sum)
    End Function

    ''' <summary>
    ''' Splits the change greedily into counts of 100, 25, 10 and 5. For each nonzero count it finds
    ''' the coin type with the matching credit byte and sends a dispense command, and PayingFlag
    ''' records whether any was sent. For example, 185 gives one 100, three 25, one 10 and no 5.
    ''' </summary>
    Public Sub PayChange(chg As Int32)
        Dim status, cmd_len As Int32
        Dim buf(BUF_SIZE) As Byte
        Dim recv_len As Int32
        Dim coinType As Byte

        PayingFlag = False
        Dim Coin100 As Byte = chg \ 100
        chg = chg - (Coin100 * 100)
        Dim Coin25 As Byte = chg \ 25
        chg = chg - (Coin25 * 25)
        Dim Coin10 As Byte = chg \ 10
        chg = chg - (Coin10 * 10)
        Dim Coin5 As Byte = chg \ 5
        chg = chg - (Coin5 * 10)

        If (existsCM = True) Then

            If (Coin100 > 0) Then
                coinType = 15
                For i As Int32 = 0 To 15
                    ' The loop keeps the last match, so when two types carry this credit the
                    ' higher index is used.
                    If CoinTypeCredit(i) = 20 Then
                        coinType = i
                    End If
                Next
                ' coinType stays 15 when no coin type has the wanted credit. So type 15 is never
                ' dispensed, and without a match nothing is sent for that value.
                If (coinType <> 15) Then
                    PayingFlag = True
                    ' The count goes in the high nibble and the coin type in the low nibble. For
                    ' example, 3 coins of type 2 give 0x32. A nibble holds at most 15 coins, so
                    ' more are sent in several commands.
                    Do While (Coin100 > 0)
                        buf(0) = &HD
                        buf(1) = (Math.Min(Coin100, 15) << 4) Or coinType
                        cmd_len = 2
                        recv_len = BUF_SIZE
                        status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
                        Coin100 -= Math.Min(Coin100, 15)
                    Loop
                End If
            End If
            If (Coin25 > 0) Then
                coinType = 15
                For i As Int32 = 0 To 15
                    If CoinTypeCredit(i) = 5 Then
                        coinType = i
                    End If
                Next
                If (coinType <> 15) Then
                    PayingFlag = True
                    buf(0) = &HD
                    buf(1) = (Coin25 << 4) Or coinType
                    cmd_len = 2
                    recv_len = BUF_SIZE
                    status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
                End If
            End If
            If (Coin10 > 0) Then
                coinType = 15
                For i As Int32 = 0 To 15
                    If CoinTypeCredit(i) = 2 Then
                        coinType = i
                    End If
                Next
                If (coinType <> 15) Then
                    PayingFlag = True
                    buf(0) = &HD
                    buf(1) = (Coin10 << 4) Or coinType
                    cmd_len = 2
                    recv_len = BUF_SIZE
                    status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
                End If
            End If
            If (Coin5 > 0) Then
                coinType = 15
                For i As Int32 = 0 To 15
                    If CoinTypeCredit(i) = 1 Then
                        coinType = i
                    End If
                Next
                If (coinType <> 15) Then
                    PayingFlag = True
                    buf(0) = &HD
                    buf(1) = (Coin5 << 4) Or coinType
                    cmd_len = 2
                    recv_len = BUF_SIZE
                    status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
                End If
            End If
        End If

        ' When nothing was dispensed, no poll will clear PayingFlag, so the countdown starts here
        ' instead.
        If (PayingFlag = False) Then
            BlankTimer = 0
            BlankTimerEnable = True
        End If
    End Sub

    ''' <summary>
    ''' Called from the coin poll on changer status 1. It refunds the whole deposit through the same
    ''' steps as an item button with price 0. It returns at once while PTotalDeposit is 0, so
    ''' nothing happens when no credit has been shown.
    ''' </summary>
    Private Sub CancelVend()
        Dim amount As Decimal

        If (PTotalDeposit = 0) Then
            Return
        End If

        DeacceptCash()

        Button1.Enabled = False
        Button1.BackColor = Color.DarkSlateGray
        Button2.Enabled = False
        Button2.BackColor = Color.DarkSlateGray
        Button3.Enabled = False
        Button3.BackColor = Color.DarkSlateGray

        Label9.Text = "Canceling ..."
        Change = TotalDeposit

        amount = Change / BillScalingFactor
        TextBox2.Text = amount.ToString("F2")
        PayChange(Change)

        ' Zeroing the totals and counts here keeps the next tick from adding the refunded deposit
        ' back in. PTotalDeposit then follows the total to 0.
        TotalDeposit = 0
        TotalCoinAccepted = 0
        TotalBillAccepted = 0
        Array.Clear(CoinsDeposited, 0, 16)
        Array.Clear(BillsDeposited, 0, 16)

        amount = TotalDeposit / BillScalingFactor
        TextBox1.Text = amount.ToString("F2")
        PTotalDeposit = TotalDeposit
    End Sub

    ''' <summary>
    ''' Each tick first advances the countdown, then polls the changer and the validator, and
    ''' updates the display and buttons when the total has changed. With BlankTime 10, ticks 1 to 10
    ''' only count, and AcceptCash runs on the eleventh tick.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim status, cmd_len As Int32
        Dim buf(BUF_SIZE) As Byte
        Dim amount As Decimal


        If (BlankTimerEnable = True) Then
            If (BlankTimer < BlankTime) Then
                BlankTimer += 1
            Else
                Label9.Text = "Accepting Cash"
                TextBox2.Text = "0.00"
                AcceptCash()
            End If
        End If
        '============================================================================================
        'Call MDB_IF
        'Poll

        Dim recv_len As Int32

        ' The reply is parsed in the same buffer, and a cancel status in it calls CancelVend
        ' during parsing.
        If (existsCM = True) Then

            buf(0) = &HB
            cmd_len = 1
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            ParseDataCoinPoll(buf, recv_len)

        End If

        If (existsBV = True) Then


            buf(0) = &H33
            cmd_len = 1
            recv_len = BUF_SIZE
            status = ExecCommand(ifHndl, buf, cmd_len, buf, recv_len)
            ParseDataBillPoll(buf, recv_len)

        End If
        '============================================================================================
        'Polling Process  End

        TotalDeposit = TotalCoinAccepted + TotalBillAccepted
        ' This block only enables buttons, because the total only grows until a sale ends. For
        ' example, a total of 150 enables buttons 1 and 2, leaves button 3 grey and shows the
        ' prompt.
        If (PTotalDeposit <> TotalDeposit) Then
            amount = TotalDeposit / BillScalingFactor
            TextBox1.Text = amount.ToString("F2")
            PTotalDeposit = TotalDeposit
            If (TotalDeposit >= Item1_Amount) Then
                Button1.Enabled = True
                Button1.BackColor = Color.DodgerBlue
            End If
            If (TotalDeposit >= Item2_Amount) Then
                Button2.Enabled = True
                Button2.BackColor = Color.DodgerBlue
            End If
            If (TotalDeposit >= Item3_Amount) Then
                Button3.Enabled = True
                Button3.BackColor = Color.DodgerBlue
            End If
            If (TotalDeposit >= MinimumItemAmount) Then
                Label9.Text = "Press Item Button."
            End If
            ' Once the total reaches the dearest price, acceptance stops until the sale ends.
            If (TotalDeposit >= MaxItemAmount) Then
                DeacceptCash()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends a sale of item 1: it stops acceptance, greys the buttons, pays TotalDeposit minus the
    ''' price as change and clears the deposit. For example, a deposit of 200 leaves 150, shown as
    ''' 1.50 and paid as one 100 and two 25.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim amount As Decimal

        DeacceptCash()

        Button1.Enabled = False
        Button1.BackColor = Color.DarkSlateGray
        Button2.Enabled = False
        Button2.BackColor = Color.DarkSlateGray
        Button3.Enabled = False
        Button3.BackColor = Color.DarkSlateGray

        Label9.Text = "Thank you for buying ..."
        Change = TotalDeposit - Item1_Amount
        amount = Change / BillScalingFactor
        TextBox2.Text = amount.ToString("F2")
        PayChange(Change)

        TotalDeposit = 0
        TotalCoinAccepted = 0
        TotalBillAccepted = 0
        Array.Clear(CoinsDeposited, 0, 16)
        Array.Clear(BillsDeposited, 0, 16)

        amount = TotalDeposit / BillScalingFactor
        TextBox1.Text = amount.ToString("F2")
        ' PTotalDeposit follows the cleared total, so the next tick sees no change and leaves the
        ' buttons grey.
        PTotalDeposit = TotalDeposit
    End Sub

    ''' <summary>
    ''' Runs the same steps with item 2's price. For example, a deposit of 200 leaves 65, paid as
    ''' two 25, one 10 and one 5.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim amount As Decimal

        DeacceptCash()

        Button1.Enabled = False
        Button1.BackColor = Color.DarkSlateGray
        Button2.Enabled = False
        Button2.BackColor = Color.DarkSlateGray
        Button3.Enabled = False
        Button3.BackColor = Color.DarkSlateGray

        Label9.Text = "Thank you for buying ..."
        Change = TotalDeposit - Item2_Amount
        amount = Change / BillScalingFactor
        TextBox2.Text = amount.ToString("F2")
        PayChange(Change)

        TotalDeposit = 0
        TotalCoinAccepted = 0
        TotalBillAccepted = 0
        Array.Clear(CoinsDeposited, 0, 16)
        Array.Clear(BillsDeposited, 0, 16)

        amount = TotalDeposit / BillScalingFactor
        TextBox1.Text = amount.ToString("F2")
        PTotalDeposit = TotalDeposit
    End Sub

    ''' <summary>
    ''' Runs the same steps with item 3's price. For example, a deposit of 350 leaves 0, so no
    ''' dispense is sent and PayChange starts the countdown directly.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim amount As Decimal

        DeacceptCash()

        Button1.Enabled = False
        Button1.BackColor = Color.DarkSlateGray
        Button2.Enabled = False
        Button2.BackColor = Color.DarkSlateGray
        Button3.Enabled = False
        Button3.BackColor = Color.DarkSlateGray

        Label9.Text = "Thank you for buying ..."
        Change = TotalDeposit - Item3_Amount
        amount = Change / BillScalingFactor
        TextBox2.Text = amount.ToString("F2")
        PayChange(Change)

        TotalDeposit = 0
        TotalCoinAccepted = 0
        TotalBillAccepted = 0
        Array.Clear(CoinsDeposited, 0, 16)
        Array.Clear(BillsDeposited, 0, 16)

        amount = TotalDeposit / BillScalingFactor
        TextBox1.Text = amount.ToString("F2")
        PTotalDeposit = TotalDeposit
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Stops polling, disables all coin and bill types and closes the interface before the form
        ' closes.
        Timer1.Enabled = False
        ' Acceptance is disabled before the handle is closed, while commands can still reach the
        ' devices.
        DeacceptCash()
        CloseIF(ifHndl)
    End Sub

End Class
