Public Class EngineTests
    <Fact>
    Public Sub EncryptIsTheInverseOfDecrypt()
        Dim Secret As String = "C:\Users\ana\dosar ă.docx|638700000000000000"
        Dim Cipher As String = PrisaVex.PrisaVex.Encrypt(Secret)
        Assert.NotEqual(Secret, Cipher)
        Convert.FromBase64String(Cipher)
        Assert.Equal(Secret, PrisaVex.PrisaVex.Decrypt(Cipher))
    End Sub

    <Fact>
    Public Sub DecryptHandsBackTextThatIsNotBase64()
        Assert.Equal("{""version"":""1""}", PrisaVex.PrisaVex.Decrypt("{""version"":""1""}"))
    End Sub

    <Fact>
    Public Sub MakeConditionMatchesEachModeOfTheLikeList()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.InitSpeedS(New List(Of String))
        Engine.InitSpeedL(New List(Of String) From {"*.LOCKY", "c:\temp\*", "*\decrypt*", "readme.txt", "*\how?to*.html"})
        Assert.True(Engine.MakeCondition("D:\Poze\vara.jpg.locky"))
        Assert.True(Engine.MakeCondition("C:\Temp\x.bin"))
        Assert.True(Engine.MakeCondition("e:\a\Decrypt_files\b.doc"))
        Assert.True(Engine.MakeCondition("README.TXT"))
        Assert.True(Engine.MakeCondition("c:\x\how_to_restore.html"))
        Assert.False(Engine.MakeCondition("c:\x\readme.txt"))
        Assert.False(Engine.MakeCondition("c:\x\how_to_restore.htm"))
    End Sub

    <Fact>
    Public Sub MakeConditionChecksTheStandardListOnlyForCreations()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.InitSpeedS(New List(Of String) From {"*.wncry"})
        Engine.InitSpeedL(New List(Of String))
        Assert.False(Engine.MakeCondition("c:\a\b.wncry", False))
        Assert.True(Engine.MakeCondition("c:\a\b.wncry", True))
    End Sub

    <Fact>
    Public Sub MakeConditionNeverFlagsMinifiedCssRecycleBinOrFailedDownloads()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.InitSpeedS(New List(Of String) From {"*"})
        Engine.InitSpeedL(New List(Of String) From {"*"})
        Assert.True(Engine.MakeCondition("c:\a\b.txt", True))
        Assert.False(Engine.MakeCondition("c:\site\app.min.css", True))
        Assert.False(Engine.MakeCondition("c:\$Recycle.Bin\S-1-5\x.doc", True))
        Assert.False(Engine.MakeCondition("c:\downloads\setup.exe.download.error", True))
    End Sub
End Class

Public Class EngineJobTests
    Private Shared Function Join(Engine As PrisaVex.PrisaVex, Filter As CBFS_Filter.CBFSFilter, EventName As String, Handler As String) As CBFS_Filter.CBFSFilter
        Dim Info As Reflection.EventInfo = Filter.GetType().GetEvent(EventName)
        Info.AddEventHandler(Filter, [Delegate].CreateDelegate(Info.EventHandlerType, Engine, Handler))
        Return Filter
    End Function

    <Fact>
    Public Sub ACreationMatchingAStandardPatternIsDeniedAndTheFileGoes()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.LoadSettings()
        Engine.LoadExceptions()
        Engine.InitSpeedS(New List(Of String) From {"*.locky"})
        Engine.InitSpeedL(New List(Of String))
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "engine-create-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Dim Filter As New CBFS_Filter.CBFSFilter
        Filter.AddFilterRule(Folder & "/*")
        Join(Engine, Filter, "OnCreateFileC", "CBFSFltCreateFileC")
        IO.File.WriteAllText(IO.Path.Combine(Folder, "photo.jpg.locky"), "x")
        IO.File.WriteAllText(IO.Path.Combine(Folder, "photo.jpg"), "x")
        Filter.Dispatch(&H100UI, 0, IO.Path.Combine(Folder, "photo.jpg.locky"))
        Filter.Dispatch(&H100UI, 0, IO.Path.Combine(Folder, "photo.jpg"))
        Assert.Equal({"photo.jpg"}, IO.Directory.GetFiles(Folder).Select(Function(F) IO.Path.GetFileName(F)).ToArray())
    End Sub
End Class
