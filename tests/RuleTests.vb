''' <summary>
''' Calls the form's rules directly. One test checks how change is split when a coin type gives no
''' credit; the other checks how long cash acceptance stays off after a purchase, counted in timer
''' ticks.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub ChangeSplitSkipsAValueThatNoCoinTypePays()
        Using machine As New Machine()
            ' With coin 2's credit set to zero, only coin 1 and coin 0 are dispensed, one of each.
            machine.Form.CoinTypeCredit(2) = 0
            machine.Form.PayChange(65)
            Assert.Equal({"dispensed 1 of coin 1", "dispensed 1 of coin 0"}, machine.Dispensed())
        End Using
    End Sub

    <Fact>
    Public Sub PayoutBusyKeepsAcceptanceOffUntilAPollWithoutIt()
        Using machine As New Machine()
            machine.Insert("coin 3")
            machine.WaitFor(Function() machine.Text("TextBox1") = "1.00")
            Dim ticks = 0
            ' The handler is added after the credit arrives, so only ticks from the purchase
            ' onward are counted.
            AddHandler machine.Form.Timer1.Tick, Sub() ticks += 1
            machine.Click("Button1")
            machine.WaitFor(Function() machine.Text("Label9") = "Accepting Cash", 10)
            ' The first poll reports payout busy, the second starts the blank time of 10 ticks.
            Assert.Equal(13, ticks)
        End Using
    End Sub

End Class
