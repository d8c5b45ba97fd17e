''' <summary>
''' Starts the built program under Mono, as the README does, on folders made in a temporary folder.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty folder, and
    ''' Dispose removes it afterwards.
    ''' </summary>
    Private ReadOnly InstallFolder As String = Directory.CreateTempSubdirectory("cleanup").FullName

    Private Shared Function Start(ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo("mono") With {.RedirectStandardError = True}
        info.Environment("MONO_IOMAP") = "all"
        ' Climbs four levels from the test output folder to the program's Debug net48 build, so
        ' that build must exist before the tests run.
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48", "CleanUpInstallFolders.exe"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Return Process.Start(info)
    End Function

    Private Shared Function RunToEnd(ParamArray args As String()) As Integer
        Using program = Start(args)
            ' Reading standard error in the background before waiting keeps the child from
            ' blocking on a full pipe while the test waits for it to exit.
            Dim errors = program.StandardError.ReadToEndAsync()
            Assert.True(program.WaitForExit(30000), "the program did not end by itself")
            ' The read finishes once the process ends and closes the stream, so Result holds all
            ' of its error output.
            Assert.DoesNotContain("Exception", errors.Result)
            Return program.ExitCode
        End Using
    End Function

    Private Function MakeFolder(ParamArray parts As String()) As String
        ' Puts InstallFolder in front of the parts; CreateDirectory also creates any missing
        ' parent folders and returns the full path.
        Return Directory.CreateDirectory(Path.Combine({InstallFolder}.Concat(parts).ToArray())).FullName
    End Function

    <Theory>
    <InlineData("SSNETE", "Solutions Schedule for .NET (SSNETCE)")>
    <InlineData("SSNETS", "Solutions Schedule for .NET (SSNETS)")>
    <InlineData("SCNET", "Studio Controls for .NET")>
    Public Sub DeletesTheFoldersOfTheProductNamed(product As String, productFolder As String)
        ' A read-only file deep inside Components means the check on Components passes only if the
        ' program can delete it despite that attribute.
        Dim nested = MakeFolder(productFolder, "Components", "Nested")
        File.WriteAllText(Path.Combine(nested, "ReadOnly.dll"), "x")
        File.SetAttributes(Path.Combine(nested, "ReadOnly.dll"), FileAttributes.ReadOnly)
        Dim help1 = MakeFolder(productFolder, "Help 1.0")
        Dim samples = MakeFolder(productFolder, "Samples")
        ' Bin and the other product's Components must survive, so only the Components, Help 1.0
        ' and Samples folders of the named product are expected to go.
        Dim other = MakeFolder(productFolder, "Bin")
        Dim otherProduct = MakeFolder("Other Product", "Components")

        Assert.Equal(0, RunToEnd(InstallFolder, product))

        Assert.False(Directory.Exists(Path.Combine(InstallFolder, productFolder, "Components")))
        Assert.False(Directory.Exists(help1))
        Assert.False(Directory.Exists(samples))
        Assert.True(Directory.Exists(other))
        Assert.True(Directory.Exists(otherProduct))
    End Sub

    <Theory>
    <InlineData("SSNETX")>
    <InlineData(Nothing)>
    Public Sub AnUnknownOrMissingProductCodeDeletesNothing(product As String)
        Dim components = MakeFolder("Components")
        Dim samples = MakeFolder("Samples")

        ' For Nothing, only the folder is passed, with no product code at all.
        Assert.Equal(0, RunToEnd(If(product Is Nothing, {InstallFolder}, {InstallFolder, product})))

        Assert.True(Directory.Exists(components))
        Assert.True(Directory.Exists(samples))
    End Sub

    <Fact>
    Public Sub WithoutArgumentsStaysOpen()
        Using program = Start()
            ' Still running after three seconds counts as a pass; Kill then stops the process.
            Assert.False(program.WaitForExit(3000), "the program ended without arguments")
            program.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub AFailedDeleteLeavesTheFoldersAfterIt()
        ' MONO_IOMAP=all maps the backslash to a folder that isn't there, so this file can't be deleted.
        Dim components = MakeFolder("Studio Controls for .NET", "Components")
        File.WriteAllText(Path.Combine(components, "Locked\File.dll"), "x")
        Dim help1 = MakeFolder("Studio Controls for .NET", "Help 1.0")
        Dim samples = MakeFolder("Studio Controls for .NET", "Samples")

        ' Exit code 0 and the surviving Help 1.0 and Samples show that the failed Components
        ' delete ends the work without an error code.
        Assert.Equal(0, RunToEnd(InstallFolder, "SCNET"))

        Assert.True(Directory.Exists(help1))
        Assert.True(Directory.Exists(samples))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(InstallFolder, True)
    End Sub

End Class
