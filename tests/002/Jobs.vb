Imports UP2013DLL

Public Class CheckIdTests
    <Fact>
    Public Sub CheckIdFindsTheChipsOfTheSelectedDevice()
        Dim p As New Part()
        p.Run("CheckId")
        Assert.True(p.Said("器件ID正确, MID=EFh, DID=AA21"))
        Assert.Equal({1, 1}, p.Results().Take(2).ToArray())
    End Sub
End Class
