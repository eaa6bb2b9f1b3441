Imports System.IO
Imports Xunit

' Installer1 as the setup calls it (through examples/SetupHost), with ApplicationData pointed at a temporary folder.
Public Class Installer1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own random temporary root, because xUnit builds a new instance per test,
    ''' and Dispose deletes that root recursively.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly install As String = Path.Combine(root, "install")
    Private ReadOnly folders As String = Path.Combine(root, "config", "APLPressure")

    Public Sub New()
        ' On Unix, .NET resolves ApplicationData from XDG_CONFIG_HOME, so the folders land under
        ' root/config/APLPressure.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(root, "config"))
        Directory.CreateDirectory(Path.Combine(install, "Data Files"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    Private Function Inbox() As String()
        ' Names are sorted so that the assertions can compare them against ordered arrays;
        ' GetFiles throws if Inbox was never created.
        Return Directory.GetFiles(Path.Combine(folders, "Inbox")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub CommitCopiesTheFoldersAplFilesOverOlderOnes()
        File.WriteAllText(Path.Combine(install, "one.apl"), "new")
        File.WriteAllText(Path.Combine(install, "two.apl"), "two")
        File.WriteAllText(Path.Combine(install, "notes.txt"), "notes")
        File.WriteAllText(Path.Combine(install, "Data Files", "three.apl"), "three")
        Directory.CreateDirectory(Path.Combine(folders, "Inbox"))
        File.WriteAllText(Path.Combine(folders, "Inbox", "one.apl"), "old")

        SetupHost.Main({install})

        ' notes.txt and Data Files/three.apl stay behind because the top level already holds .apl
        ' files, and one.apl now reads "new", not "old".
        Assert.Equal({"one.apl", "two.apl"}, Inbox())
        Assert.Equal("new", File.ReadAllText(Path.Combine(folders, "Inbox", "one.apl")))
    End Sub

    <Fact>
    Public Sub CommitTakesDataFilesOnlyWhenTheFolderHoldsNoApl()
        File.WriteAllText(Path.Combine(install, "notes.txt"), "notes")
        File.WriteAllText(Path.Combine(install, "Data Files", "three.apl"), "three")

        SetupHost.Main({install})

        ' With no top-level .apl file, three.apl comes from Data Files instead.
        Assert.Equal({"three.apl"}, Inbox())
    End Sub

    <Fact>
    Public Sub CommitMakesTheFoldersAndCopiesNothingForAMissingFolder()
        SetupHost.Main({Path.Combine(root, "missing")})

        Assert.True(Directory.Exists(Path.Combine(folders, "Processed")))
        Assert.True(Directory.Exists(Path.Combine(folders, "Failed")))
        ' Inbox() would throw if Inbox were absent, so this also checks that it was made.
        Assert.Empty(Inbox())
    End Sub
End Class
