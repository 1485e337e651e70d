' Runs the HS3DPLtoProfileFile command end to end through the stub Host, feeding typed answers
' through Console input and capturing Console output. NewFolder makes a fresh temporary working
' folder holding a two-polyline drawing, and each RunCommand call after it reads drawing.txt from
' that folder. The licence file sits at one fixed path outside those folders, so what one run
' writes there is read by later runs. The request and licence codes are set and read directly by
' the code-rule test rather than through the command.
Imports System.Management
Imports WpfCustomControlLibrary1
Imports Xunit

' The command is run as AutoCAD would run it, through the stand-in host in stubs/, in a new working folder.
Public Class CommandTests
    Private Const LicenceFile = "C:\HSPrograms\HS3DPLtoProfileFile.txt"

    Private Shared Function NewFolder() As String
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        File.WriteAllText("drawing.txt", "0,0,10 3,4,11 6,8,12.5" & vbLf & "10,0,0 10,10,5")
        Return Environment.CurrentDirectory
    End Function

    ''' <summary>
    ''' Console input is left as set, since the next call replaces it; an empty string reads as end
    ''' of input, which the stub editor turns into Cancel.
    ''' </summary>
    Private Shared Function RunCommand(typed As String) As String
        Dim screen = Console.Out, output As New StringWriter
        Console.SetIn(New StringReader(typed))
        Console.SetOut(output)
        Try
            Assert.Equal(0, Host.Main({GetType(ProfileFileCommands).Assembly.Location, "HS3DPLtoProfileFile", "drawing.txt"}))
        Finally
            Console.SetOut(screen)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub RequestCodeIsThisMachinesProcessorAndBoard()
        NewFolder()
        Dim cpu = New ManagementObjectSearcher("select * from Win32_processor").Get()(0)("processorId")
        Dim board = New ManagementObjectSearcher("select * from Win32_BaseBoard").Get()(0)("SerialNumber")
        ' The expected request code is the fixed prefix followed by the processor and board values
        ' the Management stub reads, then a line feed.
        Assert.Contains("Request Code:  HS00233DPL" & cpu & board & vbLf, RunCommand(""))
    End Sub

    <Fact>
    Public Sub LicenceCodeFollowsItsRule()
        RequestCode_HS3DPL = "HS00233DPLMADEUPPROCESSOR0000MADEUPBOARD1"
        Produce_License_Code_for_HS3DPL()
        Dim first = LicenseCode_HS3DPL
        Assert.Matches("^HS0023[0-9A-F]{54}$", first)
        RequestCode_HS3DPL = "HS00233DPLMADEUPPROCESSOR0000MADEUPBOARD2"
        Produce_License_Code_for_HS3DPL()
        Assert.NotEqual(first, LicenseCode_HS3DPL)
    End Sub

    <Fact>
    Public Sub UnlicensedRunSavesTypedCodeAndStaysRefused()
        NewFolder()
        Assert.Contains("Enter Licence Code: ", RunCommand("WRONG-1" & vbLf))
        Assert.Equal("WRONG-1", File.ReadAllText(LicenceFile))
        Assert.Contains("You don't have correct Licence Code", RunCommand(vbLf))
        Assert.Equal("", File.ReadAllText(LicenceFile))
        Assert.Contains("You don't have correct Licence Code", RunCommand(""))
    End Sub

    <Fact>
    Public Sub WrongCodeWritesNoProfile()
        Dim folder = NewFolder()
        File.WriteAllText(LicenceFile, "HS0023WRONG")
        RunCommand("0" & vbLf & "1" & vbLf)
        Assert.Empty(Directory.GetFileSystemEntries(folder, "*Export*"))
    End Sub
End Class
