Imports UP2013DLL

Public Class CheckIdTests
    <Fact>
    Public Sub CheckIdFindsTheChipsOfTheSelectedDevice()
        Dim p As New Part()
        p.Run("CheckId")
        Assert.True(p.Said("Readed correct device MID=EF, DID=AA21"))
        Assert.Equal({1, 1}, p.Results().Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub CheckIdFailsASocketWhoseChipHasAnotherId()
        Dim p As New Part()
        ClassDll.Sockets(1).Id = {&HC8, &HF1, &H0}
        p.Run("CheckId")
        Assert.Equal(1, p.Results()(0))
        Assert.Equal(0, p.Results()(1))
    End Sub
End Class
