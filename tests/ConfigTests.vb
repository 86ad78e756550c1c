''' <summary>
''' What runs under Mono: the configuration's three XML shapes through XML and the ShouldSerialize
''' rules, CloneWithoutFileGroup, AES_Encrypt as the password check uses it, and the embedded app.manifest.
''' </summary>
Public Class ConfigTests

    ''' <summary>
    ''' Builds one configuration that fills what each of the three shapes needs: AppIcon,
    ''' OutPutFile, PathLicence and a file group for design, SetupName, InstallFiles, FileCount and
    ''' Run for install, and the removal lists for uninstall. Each shape test can then check which
    ''' elements survive.
    ''' </summary>
    Private Shared Function NewFilledConfig() As BrinerenSetupConfig
        Dim config As New BrinerenSetupConfig With {
            .AppIcon = "C:\src\app.ico", .OutPutFile = "C:\out\Setup.exe", .SetupName = "Setup.exe",
            .PathLicence = "C:\src\licence.rtf", .Password = "stored", .AppPublisher = "Jallavel",
            .RequiresDotNetCoreVersion = "8",
            .Run = New List(Of BrinerenFileRun) From {New BrinerenFileRun With {.FileName = "{app}\run.exe"}}}
        Dim group As New BrinerenFilesConfig
        group.Dir.Add("{app}")
        ' Only GACRegister is True here, so the design test expects the Source element to carry
        ' exactly that one attribute.
        group.Files.Add(New BrinerenFile With {.Name = "C:\src\bin\*.dll", .GACRegister = True})
        config.Files.Add(group)
        config.InstallFiles.Add(New BrinerenFilesInstall With {.File = "1", .Dirs = "{app};{app}\bin"})
        config.FileCount = 4
        config.UninstallFiles.Add("C:\App\a.dll")
        config.UninstallFolders.Add("C:\App\")
        config.COMRegister.Add("C:\App\com.dll")
        config.GACRegister.Add("C:\App\a.dll")
        Return config
    End Function

    ''' <summary>
    ''' Loads the serialized bytes into an XDocument, so the tests check element names as they were
    ''' actually written and do not rely on reading them back through XmlSerializer.
    ''' </summary>
    Private Shared Function Parse(bytes As Byte()) As XDocument
        Using ms As New IO.MemoryStream(bytes)
            Return XDocument.Load(ms)
        End Using
    End Function

    ''' <summary>
    ''' Only the root's direct children are checked, by local name. Both lists are split on commas
    ''' without trimming, so a space after a comma would become part of the name being looked for.
    ''' </summary>
    Private Shared Sub AssertElements(doc As XDocument, present As String, absent As String)
        Dim names As List(Of String) = doc.Root.Elements.Select(Function(x) x.Name.LocalName).ToList
        For Each sName In present.Split(","c)
            Assert.Contains(sName, names)
        Next
        For Each sName In absent.Split(","c)
            Assert.DoesNotContain(sName, names)
        Next
    End Sub

    <Fact>
    Public Sub DesignShape_KeepsTheSourcesAndReadsBack()
        Dim config = NewFilledConfig()
        Dim bytes = XML.NewSerialize(config)
        Dim doc = Parse(bytes)
        ' The license path is expected as a Licence element, not PathLicence, and SetupName with
        ' the install-only lists must not appear in this shape.
        AssertElements(doc, "Files,AutoIncrementSetupVersion,RequiresFramewor_4_5,AppIcon,OutPutFile,Licence,Password",
                       "SetupName,InstallFiles,FileCount,UninstallFiles,UninstallFolders,COMRegister,GACRegister")
        ' A file entry's flags are attributes written only when True.
        Dim source As XElement = doc.Descendants("Source").Single
        Assert.Equal({"GACRegister"}, source.Attributes.Select(Function(x) x.Name.LocalName))

        ' Reading the same bytes back must restore the wildcard name, the True and False flags,
        ' the group's folder and the Guid. A Guid that changed on load would fail the last
        ' assertion.
        Dim back = XML.NewDeSerialize(Of BrinerenSetupConfig)(bytes)
        Dim file As BrinerenFile = back.Files.Single.Files.Single
        Assert.Equal("C:\src\bin\*.dll", file.Name)
        Assert.True(file.GACRegister)
        Assert.False(file.COMRegister)
        Assert.Equal("{app}", back.Files.Single.Dir.Single)
        Assert.Equal("C:\src\licence.rtf", back.PathLicence)
        Assert.Equal(config.Guid, back.Guid)
    End Sub

    <Fact>
    Public Sub InstallShape_CarriesTheZipListInsteadOfTheSources()
        Dim config = NewFilledConfig()
        ' Install mode swaps the written elements. The extra Run entry, set to run before install
        ' only with no wait, checks that every Run flag reads back as set.
        config.IsInInstallMode = True
        config.Run.Add(New BrinerenFileRun With {.FileName = "{app}\before.exe", .RunBeforeInstall = True, .RunAfterInstall = False, .WaitToCloseTime = 0})
        Dim bytes = XML.NewSerialize(config)
        Dim doc = Parse(bytes)
        AssertElements(doc, "SetupName,InstallFiles,FileCount,Password,RequiresDotNetCoreVersion,Run,COMRegister,GACRegister",
                       "Files,AppIcon,OutPutFile,Licence,AutoIncrementSetupVersion,UninstallFiles,UninstallFolders")
        ' Each InstallFiles entry is written as a Zip element, with File in the N attribute and
        ' Dirs, joined by semicolons, as its text.
        Dim zip As XElement = doc.Descendants("Zip").Single
        Assert.Equal("1", zip.Attribute("N").Value)
        Assert.Equal("{app};{app}\bin", zip.Value)

        Dim back = XML.NewDeSerialize(Of BrinerenSetupConfig)(bytes)
        Assert.Equal("1", back.InstallFiles.Single.File)
        Assert.Equal("{app};{app}\bin", back.InstallFiles.Single.Dirs)
        Assert.Equal(4L, back.FileCount)
        Assert.Equal("Setup.exe", back.SetupName)
        ' Files comes back empty because the install shape writes no file groups.
        Assert.Empty(back.Files)
        ' The run settings read back as set: the default entry runs after install only and waits 60 s.
        Assert.Equal({"False,True,60", "True,False,0"}, back.Run.Select(Function(x) $"{x.RunBeforeInstall},{x.RunAfterInstall},{x.WaitToCloseTime}"))
    End Sub

    <Fact>
    Public Sub UninstallShape_KeepsWhatToRemoveAndDropsTheInstallValues()
        Dim config = NewFilledConfig()
        ' Uninstall mode keeps the removal and registration lists. It drops Password, which is why
        ' Password reads back as Nothing.
        config.IsInUnInstallMode = True
        Dim bytes = XML.NewSerialize(config)
        AssertElements(Parse(bytes), "SetupName,UninstallFiles,UninstallFolders,COMRegister,GACRegister",
                       "Password,SetupVersion,Run,RequiresDotNetCoreVersion,AppPublisher,InstallFiles,Files,Licence")

        Dim back = XML.NewDeSerialize(Of BrinerenSetupConfig)(bytes)
        Assert.Equal("C:\App\a.dll", back.UninstallFiles.Single)
        Assert.Equal("C:\App\", back.UninstallFolders.Single)
        Assert.Equal("C:\App\com.dll", back.COMRegister.Single)
        Assert.Equal("C:\App\a.dll", back.GACRegister.Single)
        Assert.Null(back.Password)
    End Sub

    <Fact>
    Public Sub CloneWithoutFileGroup_CopiesAllButTheFileGroups()
        Dim config = NewFilledConfig()
        config.IsInInstallMode = True
        ' The clone takes the original's mode, Guid and values, but not its file groups. Clearing
        ' the clone's Files must leave the original's single group in place.
        Dim clone = config.CloneWithoutFileGroup

        Assert.Empty(clone.Files)
        Assert.Single(config.Files)
        Assert.True(clone.IsInInstallMode)
        Assert.Equal(config.Guid, clone.Guid)
        Assert.Equal("Setup.exe", clone.SetupName)
        Assert.Equal("stored", clone.Password)
        ' The copy is shallow: FnCompile's additions to the clone's lists reach the original.
        Assert.Same(config.InstallFiles, clone.InstallFiles)
    End Sub

    <Fact>
    Public Sub AES_Encrypt_MatchesTheStoredValueOnlyForTheSamePassword()
        ' A fresh Guid is the input on each run, so the check does not depend on any fixed input
        ' text.
        Dim sGuid As String = Guid.NewGuid.ToString
        Dim stored As String = clsCrypto.AES.AES_Encrypt(sGuid, "s3nha")

        ' The key and IV come only from the pass, so equal input and pass must give equal text. A
        ' different pass or a different input must each give a different result.
        Assert.Equal(stored, clsCrypto.AES.AES_Encrypt(sGuid, "s3nha"))
        Assert.NotEqual(stored, clsCrypto.AES.AES_Encrypt(sGuid, "outra"))
        Assert.NotEqual(stored, clsCrypto.AES.AES_Encrypt(Guid.NewGuid.ToString, "s3nha"))
        Assert.NotEmpty(Convert.FromBase64String(stored))
    End Sub

    <Fact>
    Public Sub AppManifest_IsEmbeddedUnderTheNameFnCompileReads()
        Dim asm = GetType(XML).Assembly
        ' The manifest is looked up as the assembly's simple name followed by ".app.manifest". If
        ' it is embedded under any other name, s is Nothing and the test fails.
        Using s = asm.GetManifestResourceStream($"{asm.GetName.Name}.app.manifest")
            Assert.Contains("requireAdministrator", New IO.StreamReader(s).ReadToEnd)
        End Using
    End Sub

End Class
