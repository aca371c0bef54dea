''' <summary>
''' Drives the vending form end to end through the Machine helper. Each test writes coin, bill and
''' lever lines to its input file, pumps the form's timer until the text or credit shown matches,
''' then checks the log of enable, stack and dispense lines. In these runs coin 0 to coin 3 are
''' worth 0.05, 0.10, 0.25 and 1.00, bill 0 is worth 1.00 and bill 3 is worth 20.00.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub StartUpShowsPricesAndAcceptsCash()
        Using machine As New Machine()
            Assert.Equal("MDB Test", machine.Form.Text)
            Assert.Equal({"$0.50", "$1.35", "$3.50"}, {machine.Text("Label4"), machine.Text("Label5"), machine.Text("Label6")})
            Assert.Equal("Accepting Cash", machine.Text("Label9"))
            ' At start-up every coin and bill type is enabled, and these two lines are the whole
            ' log.
            Assert.Equal({"coin types enabled FFFF", "bill types enabled FFFF"}, machine.Log())
        End Using
    End Sub

    <Fact>
    Public Sub CoinsAddTheirCreditAndTurnOnTheItemsTheyReach()
        Using machine As New Machine()
            machine.Insert("coin 2", "coin 2")
            machine.WaitFor(Function() machine.Text("TextBox1") = "0.50")
            machine.Insert("coin 3")
            machine.WaitFor(Function() machine.Text("TextBox1") = "1.50")
            ' Credit of 1.50 reaches the 0.50 and 1.35 items but not the 3.50 one.
            Assert.Equal({True, True, False}, {machine.Enabled("Button1"), machine.Enabled("Button2"), machine.Enabled("Button3")})
            Assert.Equal("Press Item Button.", machine.Text("Label9"))
            ' A 50c coin has no tube and goes to the cashbox.
            machine.Insert("coin 4")
            machine.WaitFor(Function() machine.Text("TextBox1") = "2.00")
        End Using
    End Sub

    <Fact>
    Public Sub BillInEscrowIsStackedAndCredited()
        Using machine As New Machine()
            machine.Insert("bill 0")
            machine.WaitFor(Function() machine.Text("TextBox1") = "1.00")
            machine.WaitFor(Function() machine.Form.BillsStacked(0) = 1)
            Assert.Contains("bill 0 stacked", machine.Log())
        End Using
    End Sub

    <Fact>
    Public Sub BuyingPaysTheChangeAndAcceptsCashAgain()
        Using machine As New Machine()
            machine.Insert("coin 3", "coin 3")
            machine.WaitFor(Function() machine.Text("TextBox1") = "2.00")
            ' Taken just before the click, this coin is reported by the next poll and credited once.
            machine.Insert("coin 2")
            machine.Click("Button2")
            Assert.Equal("Thank you for buying ...", machine.Text("Label9"))
            ' Change is 2.00 minus the 1.35 price and moves to the change box, while credit goes
            ' back to zero.
            Assert.Equal({"0.65", "0.00"}, {machine.Text("TextBox2"), machine.Text("TextBox1")})
            ' The 0.65 is split largest coin first: two 0.25 coins, one 0.10 and one 0.05.
            Assert.Equal({"dispensed 2 of coin 2", "dispensed 1 of coin 1", "dispensed 1 of coin 0"}, machine.Dispensed())
            machine.WaitFor(Function() machine.Text("TextBox1") = "0.25")
            ' Getting back to accepting cash can take longer than the default five seconds, so the
            ' limit here is ten.
            machine.WaitFor(Function() machine.Text("Label9") = "Accepting Cash", 10)
            Assert.Equal({"0.00", "0.25"}, {machine.Text("TextBox2"), machine.Text("TextBox1")})

            ' More than 15 coins of one value take two dispense commands.
            machine.Insert("bill 3")
            machine.WaitFor(Function() machine.Text("TextBox1") = "20.25")
            machine.Click("Button3")
            ' Credit of 20.25 minus 3.50 leaves 16.75. That is sixteen 1.00 coins, sent as 15 plus
            ' 1, then three 0.25 coins; Skip(3) drops the first purchase's commands.
            Assert.Equal({"dispensed 15 of coin 3", "dispensed 1 of coin 3", "dispensed 3 of coin 2"}, machine.Dispensed().Skip(3))
        End Using
    End Sub

    <Fact>
    Public Sub CoinReturnLeverRefundsTheDepositAndIsIgnoredWithoutOne()
        Using machine As New Machine()
            machine.Insert("return")
            machine.WaitFor(Function() machine.Form.ChangerStatus = 1)
            Assert.Equal("Accepting Cash", machine.Text("Label9"))
            ' With no credit, the lever leaves the message as it was and pays nothing.
            Assert.Empty(machine.Dispensed())

            machine.Insert("coin 2", "coin 1")
            machine.WaitFor(Function() machine.Text("TextBox1") = "0.35")
            machine.Insert("return")
            machine.WaitFor(Function() machine.Text("Label9") = "Canceling ...")
            ' The whole 0.35 deposit shows as change and is paid as one 0.25 coin and one 0.10
            ' coin.
            Assert.Equal({"0.35", "0.00"}, {machine.Text("TextBox2"), machine.Text("TextBox1")})
            Assert.Equal({"dispensed 1 of coin 2", "dispensed 1 of coin 1"}, machine.Dispensed())
        End Using
    End Sub

    <Fact>
    Public Sub ClosingDisablesEveryCoinAndBillType()
        ' There is no Using block, so the log can be read after Dispose; Skip(2) passes over the
        ' start-up enable lines.
        Dim machine As New Machine()
        machine.Dispose()
        Assert.Equal({"coin types enabled 0000", "bill types enabled 0000"}, machine.Log().Skip(2))
    End Sub

End Class
