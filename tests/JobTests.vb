Public Class JobTests

    <Fact>
    Public Sub StartUpShowsPricesAndAcceptsCash()
        Using machine As New Machine()
            Assert.Equal("MDB Test", machine.Form.Text)
            Assert.Equal({"$0.50", "$1.35", "$3.50"}, {machine.Text("Label4"), machine.Text("Label5"), machine.Text("Label6")})
            Assert.Equal("Accepting Cash", machine.Text("Label9"))
            Assert.Equal({"coin types enabled FFFF", "bill types enabled FFFF"}, machine.Log())
        End Using
    End Sub

End Class
