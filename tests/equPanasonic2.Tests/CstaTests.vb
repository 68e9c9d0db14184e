' What the driver makes of the switch's messages, handed to it without a link.
Public Class CstaTests

    <Fact>
    Public Sub TimeIsReadAsYearMonthDayInAnyCulture()
        Dim oCulture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Dim p As New UCClient.dbPacket("Csta")
        equPanasonic2.Csta.ParseAsn(Chr(&H17) & Chr(12) & "260305101112", "", 1, "", p)
        Thread.CurrentThread.CurrentCulture = oCulture
        Assert.Equal(New Date(2026, 3, 5, 10, 11, 12), CDate(p.Value("Time")))
    End Sub

    <Fact>
    Public Sub DirectoryWithoutMonitorValuesListsEveryDevice()
        Dim Equ As New equPanasonic2.Equipment
        Dim Dir As UCClient.dbPacket = Nothing
        AddHandler Equ.EquipmentEvent, Sub(p As UCClient.dbPacket) If p.Value("Event") = "Directory" Then Dir = p
        Equ.GetDirectory()
        Equ.ProcessDirectory(New UCClient.dbPacket("Csta", "State=1,Device=201,Device2=202,Device3=203"))
        Assert.True(ServerFixture.WaitFor(Function() Dir IsNot Nothing, 5))
        Assert.Equal("202", CStr(Dir.Value("Extensions\#1\ShortName")))
        Assert.Equal("203", CStr(Dir.Value("Extensions\#2\ShortName")))
    End Sub
End Class
