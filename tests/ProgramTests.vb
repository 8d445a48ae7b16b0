Imports App.Persistence

' The program part. Its settings, DBManager and paths sit behind the hidden string table (README,
' "At start"); these tests take what runs without it.
Public Class ProgramTests

    ' frmConfig loads the stored mask into its check boxes, saves them back, and the next load
    ' (frmConfig's or frmInventory's 16 antennas) reads the same flags.
    <Fact>
    Public Sub AntennaMaskSavedBySettingsLoadsBack()
        Dim bits As Boolean() = PersistenceHelpers.StringToBits("0100000000000000")
        Assert.False(bits(0))
        Assert.True(bits(1))
        bits(0) = True
        Dim saved As String = PersistenceHelpers.BitsToString(bits)
        Assert.Equal("1100000000000000", saved)
        Dim loaded As Boolean() = PersistenceHelpers.StringToBits(saved)
        Assert.Equal(16, loaded.Length)
        Assert.Equal(bits, loaded)
    End Sub

End Class
