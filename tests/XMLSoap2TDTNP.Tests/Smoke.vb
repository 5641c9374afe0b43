Imports Xunit
Public Class Smoke
    <Fact>
    Public Sub Runs()
        Assert.True(Global.XMLSoap2TDTNP.XMLSoap2TDTNP.ProgramFiles IsNot Nothing)
    End Sub
End Class
