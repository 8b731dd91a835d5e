''' <summary>
''' Runs MdlMain.Main as the program does, in a fresh current folder with the console redirected.
''' The tests share the console and the current folder, so they stay in this one class, which
''' xunit runs one test at a time.
''' </summary>
Public Class MainTests
    Implements IDisposable

    Private ReadOnly mOldDir As String = Directory.GetCurrentDirectory()
    Private ReadOnly mOldOut As TextWriter = Console.Out
    Private ReadOnly mOldIn As TextReader = Console.In
    Private ReadOnly mTempDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(mTempDir)
        Directory.SetCurrentDirectory(mTempDir)
        EmptyDir.MdlMain.CodeReturn = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(mOldOut)
        Console.SetIn(mOldIn)
        Directory.SetCurrentDirectory(mOldDir)
        Directory.Delete(mTempDir, True)
    End Sub

    Private Function Run(ByVal pArgs As String, Optional ByVal pInput As String = "") As Tuple(Of Integer, String)
        Dim output As New StringWriter
        Console.SetOut(output)
        Console.SetIn(New StringReader(pInput))
        Dim code As Integer = EmptyDir.MdlMain.Main(pArgs.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
        Return Tuple.Create(code, output.ToString)
    End Function

    ' x/a/b and x/c are empty, x/d holds a file.
    Private Sub MakeTree()
        Directory.CreateDirectory(Path.Combine("x", "a", "b"))
        Directory.CreateDirectory(Path.Combine("x", "c"))
        Directory.CreateDirectory(Path.Combine("x", "d"))
        File.WriteAllText(Path.Combine("x", "d", "f.txt"), "f")
    End Sub

    Private Shared Function Listed(ByVal pOutput As String, ParamArray pParts() As String) As Boolean
        Return pOutput.Contains(Path.GetFullPath(Path.Combine(pParts)) & Environment.NewLine)
    End Function

    <Fact>
    Public Sub AnalyseListsEmptyFoldersAndDeletesNothing()
        MakeTree()
        Dim r = Run("/a /d x")
        Assert.Equal(0, r.Item1)
        Assert.True(Listed(r.Item2, "x", "a", "b"))
        Assert.True(Listed(r.Item2, "x", "c"))
        Assert.False(Listed(r.Item2, "x", "a"))
        Assert.Contains("Nombre de répertoires trouvés : 2", r.Item2)
        Assert.True(Directory.Exists(Path.Combine("x", "a", "b")))
        Assert.True(Directory.Exists(Path.Combine("x", "c")))
    End Sub

    <Fact>
    Public Sub DeleteWithoutAskingRemovesEmptyFoldersBottomUp()
        MakeTree()
        Dim r = Run("/-Y /D x")
        Assert.Equal(0, r.Item1)
        Assert.Equal({Path.Combine("x", "d")}, Directory.GetDirectories("x"))
        Assert.True(File.Exists(Path.Combine("x", "d", "f.txt")))
        Assert.Contains("Nombre de répertoires trouvés : 3", r.Item2)
    End Sub

    ' x/p/leaf and x/q/leaf are alike, so the order in which the folder lists them does not
    ' matter. The first leaf gets an answer that is not o/n/t, then "o"; its parent, left empty,
    ' gets "n"; the other leaf gets "t", which deletes it and then its parent without asking.
    <Fact>
    Public Sub ConfirmAsksForEachFolderUntilAll()
        Directory.CreateDirectory(Path.Combine("x", "p", "leaf"))
        Directory.CreateDirectory(Path.Combine("x", "q", "leaf"))
        Dim r = Run("/y /d x", "peut-etre" & vbLf & "o" & vbLf & "N" & vbLf & "t" & vbLf)
        Assert.Equal(0, r.Item1)
        Dim left() As String = Directory.GetDirectories("x")
        Assert.Single(left)
        Assert.Empty(Directory.GetDirectories(left(0)))
        Assert.Equal(4, r.Item2.Split({" (Oui/Non/Tous) : "}, StringSplitOptions.None).Length - 1)
        Assert.Contains("Nombre de répertoires trouvés : 3", r.Item2)
    End Sub

    <Theory>
    <InlineData("/a /y /d x", "/a, /-y et /y ne peuvent pas etre utiliser en meme temps")>
    <InlineData("/a x", "/d et /f ne peuvent pas etre utiliser en meme temps")>
    <InlineData("/a /d x y", "Parametre non valide dans la ligne de commande : ""y""")>
    <InlineData("/a /d x/c", "Parametre 'nom de fichier/dossier' incorrecte : ""x/c""")>
    Public Sub BadCommandLineShowsMessageAndScansNothing(ByVal pArgs As String, ByVal pMessage As String)
        MakeTree()
        Dim r = Run(pArgs)
        Assert.Equal(0, r.Item1)
        Assert.Contains(pMessage, r.Item2)
        Assert.DoesNotContain("Chemin analysé", r.Item2)
    End Sub

    <Fact>
    Public Sub NoArgumentPrintsTheHelp()
        Dim r = Run("")
        Assert.Equal(0, r.Item1)
        Assert.Contains("Syntaxe : EmptyDir /a|/y|/-y /d|/f dossier", r.Item2)
        Assert.DoesNotContain("Impossible d'afficher", r.Item2)
    End Sub

    <Fact>
    Public Sub NoPathReportsTheExceptionWith255()
        Dim r = Run("/a /d")
        Assert.Equal(255, r.Item1)
        Assert.Contains("Exception non gérée", r.Item2)
        Assert.Contains("System.ArgumentException", r.Item2)
    End Sub

    <Fact>
    Public Sub MissingFolderPrintsIOMessageAndCountsNothing()
        Dim message As String = Assert.Throws(Of DirectoryNotFoundException)(
            Function() New DirectoryInfo("absent").GetDirectories()).Message
        Dim r = Run("/a /d absent")
        Assert.Equal(0, r.Item1)
        Assert.Contains(message, r.Item2)
        Assert.Contains("Nombre de répertoires trouvés : 0", r.Item2)
    End Sub

End Class
