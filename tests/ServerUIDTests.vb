' The tests set WMI_DATA, which the whole process shares, so none runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' GetServerUID on machine files that the tests write and name in WMI_DATA
''' </summary>
Public Class ServerUIDTests

    ''' <summary>
    ''' The serial number changes the UID when it goes from 1001 to 1002.
    ''' </summary>
    Private Const BIOS As String = "[Win32_BIOS]" & vbLf & "Manufacturer=Acme" & vbLf & "SerialNumber=1001" & vbLf

    Private Function GetUID(ByVal strMachine As String) As String
        ' A temporary file stands in for the machine. The Finally clears WMI_DATA and deletes the
        ' file even when GetServerUID throws, so the next test starts with neither.
        Dim strPath As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(strPath, strMachine)
        Environment.SetEnvironmentVariable("WMI_DATA", strPath)
        Try
            Return New AppSecurity().GetServerUID()
        Finally
            Environment.SetEnvironmentVariable("WMI_DATA", Nothing)
            IO.File.Delete(strPath)
        End Try
    End Function

    Private Function Processor(ByVal ParamArray strProperties() As String) As String
        ' Each call writes one [Win32_Processor] header, so joining two calls gives two processor
        ' instances.
        Return "[Win32_Processor]" & vbLf & String.Join(vbLf, strProperties) & vbLf
    End Function

    <Fact>
    Public Sub UIDIsEightGroupsOfFourHexDigitsAndFollowsTheData()
        Dim strUID As String = GetUID(Processor("ProcessorId=BFEB") & BIOS)
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){7}$", strUID)
        Assert.Equal(strUID, GetUID(Processor("ProcessorId=BFEB") & BIOS))
        Assert.NotEqual(strUID, GetUID(Processor("ProcessorId=BFEB") & BIOS.Replace("1001", "1002")))
    End Sub

    <Fact>
    Public Sub FallbackOrderDecidesTheUID()
        Dim strUID As String = GetUID(Processor("ProcessorId=BFEB") & BIOS)
        ' Adding Name after ProcessorId leaves the UID unchanged. Adding UniqueId changes it, so
        ' UniqueId is preferred. Without either of them, Manufacturer added between Name and
        ' MaxClockSpeed makes no difference.
        Assert.Equal(strUID, GetUID(Processor("ProcessorId=BFEB", "Name=Xeon") & BIOS))
        Assert.NotEqual(strUID, GetUID(Processor("UniqueId=U1", "ProcessorId=BFEB") & BIOS))
        Assert.Equal(GetUID(Processor("Name=Xeon", "MaxClockSpeed=2400") & BIOS), GetUID(Processor("Name=Xeon", "Manufacturer=Intel", "MaxClockSpeed=2400") & BIOS))
    End Sub

    <Fact>
    Public Sub InstanceLackingThePropertyIsPassedOver()
        ' The first instance has no ProcessorId, so the UID comes from the second instance.
        Assert.Equal(GetUID(Processor("ProcessorId=BFEB") & BIOS), GetUID(Processor("Name=First") & Processor("ProcessorId=BFEB") & BIOS))
    End Sub

    <Fact>
    Public Sub NoDataFileGivesEmptyUID()
        ' The named file does not exist, so reading the instances throws and GetServerUID is
        ' expected to return an empty string.
        Environment.SetEnvironmentVariable("WMI_DATA", IO.Path.Combine(IO.Path.GetTempPath(), "no-such-machine.txt"))
        Try
            Assert.Equal("", New AppSecurity().GetServerUID())
        Finally
            Environment.SetEnvironmentVariable("WMI_DATA", Nothing)
        End Try
    End Sub

End Class
