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

    ' The validator rules as frmConfig (power boxes) and frmInitSpaTag (serial box) set them.
    <Fact>
    Public Sub EntryBoxesRefuseWhatTheirJobsCannotTake()
        Dim validator As New RenleTro.Windows.Forms.FormValidator
        Dim power As New Windows.Forms.TextBox, serial As New Windows.Forms.TextBox
        validator.AddDouble(power, 30, 1000, 0, 0, False, False)
        validator.AddCustomRegEx(serial, PersistenceHelpers.CodePattern, "", True)
        power.Text = " 300.5"
        Assert.False(validator.IsControlValid(power))
        power.Text = " 300"
        Assert.True(validator.IsControlValid(power))
        serial.Text = "Hello"
        Assert.False(validator.IsControlValid(serial))
        serial.Text = "A000001"
        Assert.True(validator.IsControlValid(serial))
        Assert.Equal("A000001", New RenleTro.GalaxyTRACK.IxreLia.BRIREZO96(RenleTro.GalaxyTRACK.IxreLia.BRIREZO96.FilterValues.SingleItem, Date.Today, serial.Text).SerialNumber)
    End Sub

End Class
