<Collection("Host")>
Public Class FastMCTests
    Private ReadOnly host As HostFixture

    Public Sub New(ByVal host As HostFixture)
        Me.host = host
    End Sub

    <Fact>
    Public Sub FastMCWritesTheMeanOfTheCompiledChain()
        ' SUM over a range and IF come from ExcelToVBA, NORMINV from WorksheetFunctions: 2 + 3 + 6 + 1 + 2.
        host.SetCells("G1", "2", "G2", "3", "G3", "=G1*G2", "G5", "=IF(AND(G1>0,OR(G2<0,G3>0)),CHOOSE(2,1,G1,3),0)",
                      "G4", "=SUM(G1:G3)+NORMINV(0.5,1,2)+G5")
        Assert.Equal(14.0, host.Simulate("FastMC", "G4", "H4", "1,000"))

        ' U + 2 * NORMSINV(U) + 10 has the mean 10.5 and a standard deviation near 2.1, so the mean
        ' of 10,000 runs lies within 0.2 of it, about ten standard errors.
        host.SetCells("K1", "=RAND()", "K2", "=NORMSINV(K1)*2+10", "K3", "=SUM(K1:K2)")
        Assert.InRange(CDbl(host.Simulate("FastMC", "K3", "L3", "10,000")), 10.3, 10.7)

        ' R20C1 (A20) is a prefix of R20C10 (J20), yet both stay inputs, of the result and of D20, and
        ' A20 is worked out before them: 1 + 7. An empty cell reads as 0.
        host.SetCells("J20", "1", "C20", "5", "B20", "=C20+1", "A20", "=B20+1", "L20", "=J20+A20", "D20", "=J20+A20", "M20", "=D20")
        Assert.Equal(8.0, host.Simulate("FastMC", "L20", "L21", "1,000"))
        Assert.Equal(8.0, host.Simulate("FastMC", "M20", "M21", "1,000"))
        host.SetCells("E20", "=F20+2")
        Assert.Equal(2.0, host.Simulate("FastMC", "E20", "E21", "10"))
    End Sub

    <Fact>
    Public Sub CheckedMistakesPutTheirMessagesIntoTheOutputCell()
        Const prefix = "An error occurred during Monte-Carlo evaluation:" & vbCrLf
        host.SetCells("N1", "4", "N2", "=LOG10(N1)", "N4", "=N3+1")
        Assert.Equal(prefix & "Simulation cell has no formula", host.Simulate("FastMC", "N1", "O1", "10"))
        Assert.StartsWith(prefix & "Error: compilation failed" & vbCrLf & "(", CStr(host.Simulate("FastMC", "N2", "O2", "10")))
        host.Ui(Sub() host.Sheet.Sheet.Range("N3").FormulaArrayA1 = "N1*2")
        Assert.Equal(prefix & "Array formulas are not supported.", host.Simulate("FastMC", "N4", "O4", "10"))
    End Sub
End Class
