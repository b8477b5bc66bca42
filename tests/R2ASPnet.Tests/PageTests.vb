' One test at a time: each answers just the prompts that its own press opens.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The page's three jobs and the errors it reports, pressed on a served part.
''' </summary>
Public MustInherit Class PageTests
    ''' <summary>
    ''' The served part under test, one fixture shared by every test of the derived class.
    ''' </summary>
    Private ReadOnly page As PartServer

    Protected Sub New(page As PartServer)
        Me.page = page
    End Sub

    ''' <summary>
    ''' Returns the digits after "GunUID OK :" in the reply, or an empty string when the reply holds
    ''' no such line.
    ''' </summary>
    Private Function GenUID(seed As String) As String
        Return Regex.Match(page.Press("btnGenUID", seed), "GunUID OK :(\d+)").Groups(1).Value
    End Function

    <Fact>
    Public Sub GenUIDReportsTheUserIdMadeFromTheSeed()
        Dim reply = page.Press("btnGenUID", "12345")
        Assert.Matches("GunUID OK :[1-9]", reply)
    End Sub

    <Fact>
    Public Sub WriteStoresTheTextInTheBlock()
        Dim uid = GenUID("write")
        Assert.Contains("Write:  helloworld", page.Press("btnWrite", uid, "2", "helloworld"))
    End Sub

    <Fact>
    Public Sub ReadGivesBackTheBlockWritten()
        Dim uid = GenUID("read")
        page.Press("btnWrite", uid, "3", "read back")
        ' The block reads back at 512 characters: the 9 written characters plus 503 null
        ' characters.
        Assert.Contains("Read:  read back" & New String(vbNullChar, 503), page.Press("btnRead", uid, "3"))
    End Sub

    <Fact>
    Public Sub BlockIndexOutsideZeroToFourIsReported()
        Dim uid = GenUID("index")
        Assert.Contains("Error: A0100004", page.Press("btnRead", uid, "7"))
    End Sub

    <Fact>
    Public Sub UserIdOfNoKeyIsReported()
        ' Only one answer is given, because Press fails if no new prompt opens before the reply
        ' comes back.
        Assert.Contains("Error: A0100001", page.Press("btnWrite", "1"))
    End Sub

    <Fact>
    Public Sub NoKeyPluggedInIsReported()
        File.Move(page.KeyFile, page.KeyFile & ".away")
        Try
            Assert.Contains("No Find rockey2 0", page.Press("btnGenUID"))
        Finally
            File.Move(page.KeyFile & ".away", page.KeyFile)
        End Try
    End Sub
End Class

''' <summary>
''' IClassFixture builds one Part001 for this class and runs every inherited Fact against it.
''' </summary>
Public Class Part001Tests : Inherits PageTests
    Implements IClassFixture(Of Part001)

    Public Sub New(page As Part001)
        MyBase.New(page)
    End Sub
End Class

Public Class Part002Tests : Inherits PageTests
    Implements IClassFixture(Of Part002)

    Public Sub New(page As Part002)
        MyBase.New(page)
    End Sub
End Class
