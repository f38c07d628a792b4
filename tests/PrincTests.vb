Imports System.IO
Imports Xunit

' Each test runs the built MovePorMes.exe under mono, as a user does, on folders it makes.
Public Class PrincTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own empty source and
    ''' destination folders, and Dispose removes both afterwards.
    ''' </summary>
    Private ReadOnly Origem As String = Pasta()
    Private ReadOnly Destino As String = Pasta()

    ''' <summary>
    ''' Each folder gets a random name under the temp directory, so tests running side by side do
    ''' not share folders.
    ''' </summary>
    Private Shared Function Pasta() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive because the program leaves month folders, copied files and
        ' subfolders behind.
        Directory.Delete(Origem, True)
        Directory.Delete(Destino, True)
    End Sub

    Private Shared Function Executa(ParamArray Args As String()) As String
        ' Only the executable path is quoted. The arguments are joined with single spaces and are
        ' not quoted, so each one must be free of spaces to reach the program intact.
        Dim Info As New ProcessStartInfo("mono", """" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MovePorMes.exe") + """ " + String.Join(" ", Args))
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Using Proc As Process = Process.Start(Info)
            ' All output is read before WaitForExit, so a full output pipe cannot leave the child
            ' blocked while the test waits for it.
            Dim Saida As String = Proc.StandardOutput.ReadToEnd()
            Proc.WaitForExit()
            Return Saida
        End Using
    End Function

    ' A file with the given age in months, or a folder holding a file when Conteudo is given.
    Private Function Elem(Nome As String, Meses As Integer, Optional Conteudo As String = Nothing) As Date
        Dim Caminho As String = Path.Combine(Origem, Nome)
        ' The age is counted back from now. The returned date, formatted as yyyy-MM, names the
        ' month folder the item is expected in; five months before a March date gives the previous
        ' October.
        Dim Data As Date = Now.AddMonths(-Meses)
        If Conteudo Is Nothing Then
            File.WriteAllText(Caminho, Nome)
            ' The time is set after writing, because writing would reset it to now.
            File.SetLastWriteTime(Caminho, Data)
        Else
            Directory.CreateDirectory(Caminho)
            File.WriteAllText(Path.Combine(Caminho, Conteudo), Conteudo)
            ' The folder's time is set only after the inner file is created, because adding that
            ' file updates the folder's own time.
            Directory.SetLastWriteTime(Caminho, Data)
        End If
        Return Data
    End Function

    <Fact>
    Public Sub UsageShowsHelpAndDoesNothingElse()
        ' An empty string starts the program with no arguments at all.
        For Each Args In {"", "-help"}
            Dim Saida As String = Executa(Args)
            Assert.Contains("-qtdlocal 1", Saida)
            Assert.Contains("-naoelimina", Saida)
            ' Without "[", no tagged log line such as [INFO] or [ERRO] was printed.
            Assert.DoesNotContain("[", Saida)
        Next
    End Sub

    <Fact>
    Public Sub MoveSendsOldItemsToTheirMonthFolder()
        Dim Mes As String = Format(Elem("velho.txt", 5), "yyyy-MM")
        Elem("pasta", 5, "dentro.txt")
        Elem("novo.txt", 0)

        ' The trailing separator checks that an origin given this way is still accepted.
        Dim Saida As String = Executa("-origem", Origem + Path.DirectorySeparatorChar, "-destino", Destino)

        Assert.Contains("[AVISO]", Saida)
        Assert.True(File.Exists(Path.Combine(Destino, Mes, "velho.txt")))
        Assert.True(File.Exists(Path.Combine(Destino, Mes, "pasta", "dentro.txt")))
        Assert.False(File.Exists(Path.Combine(Origem, "velho.txt")))
        Assert.False(Directory.Exists(Path.Combine(Origem, "pasta")))
        Assert.True(File.Exists(Path.Combine(Origem, "novo.txt")))
        Assert.Matches("arquivos movidos \(da origem\): +1\r?\n", Saida)
        ' Matching the tail "rios" counts folders while avoiding the accented letter; novo.txt is
        ' too recent and must not be counted.
        Assert.Matches("rios movidos \(da origem\): +1\r?\n", Saida)
        Assert.Matches("Tempo decorrido: +\d\d:\d\d:\d\d", Saida)
    End Sub

    <Fact>
    Public Sub CopyLeavesTheSourceAndPrintsTheLog()
        Dim Mes As String = Format(Elem("velho.txt", 5), "yyyy-MM")
        Elem("pasta", 5, "dentro.txt")

        Dim Saida As String = Executa("-naoelimina", "-origem", Origem, "-destino", Destino)

        Assert.True(File.Exists(Path.Combine(Destino, Mes, "velho.txt")))
        Assert.True(File.Exists(Path.Combine(Destino, Mes, "pasta", "dentro.txt")))
        Assert.True(File.Exists(Path.Combine(Origem, "velho.txt")))
        Assert.True(File.Exists(Path.Combine(Origem, "pasta", "dentro.txt")))
        ' The copy log must show the full destination path of the nested file, in quotes.
        Assert.Contains("'" + Path.Combine(Destino, Mes, "pasta", "dentro.txt") + "'", Saida)
        Assert.Matches("arquivos copiados \(da origem\): +1\r?\n", Saida)
        Assert.Matches("rios copiados \(da origem\): +1\r?\n", Saida)
    End Sub

    <Fact>
    Public Sub MissingDestinationIsReportedAndNothingMoves()
        Elem("velho.txt", 5)

        ' This destination is never created, so the program must refuse to start.
        Dim Saida As String = Executa("-origem", Origem, "-destino", Path.Combine(Destino, "nada"))

        Assert.Contains("[ERRO]", Saida)
        Assert.Contains("-destino", Saida)
        Assert.True(File.Exists(Path.Combine(Origem, "velho.txt")))
    End Sub

    <Fact>
    Public Sub ItemThatFailsIsReportedAndTheOthersGoOn()
        Dim Mes As String = Format(Elem("velho.txt", 5), "yyyy-MM")
        Elem("pasta", 5, "dentro.txt")
        ' A file that already sits at velho.txt's target makes that copy fail. The test then
        ' checks the file is left untouched, with 0 files and 1 folder counted.
        Directory.CreateDirectory(Path.Combine(Destino, Mes))
        File.WriteAllText(Path.Combine(Destino, Mes, "velho.txt"), "outro")

        Dim Saida As String = Executa("-origem", Origem, "-destino", Destino, "-naoelimina")

        Assert.Contains("[ERRO] Erro ao tratar elemento '" + Path.Combine(Origem, "velho.txt") + "'", Saida)
        Assert.Equal("outro", File.ReadAllText(Path.Combine(Destino, Mes, "velho.txt")))
        Assert.True(File.Exists(Path.Combine(Destino, Mes, "pasta", "dentro.txt")))
        Assert.Matches("arquivos copiados \(da origem\): +0\r?\n", Saida)
        Assert.Matches("rios copiados \(da origem\): +1\r?\n", Saida)
    End Sub

    <Fact>
    Public Sub OnlyItemsOlderThanQtdLocalMonthsAreSent()
        ' With -qtdlocal 1, the one-month-old file stays in the source and the two-month-old file
        ' is sent.
        Elem("um.txt", 1)
        Dim Mes As String = Format(Elem("dois.txt", 2), "yyyy-MM")

        Executa("-origem", Origem, "-destino", Destino, "-qtdlocal", "1")

        Assert.True(File.Exists(Path.Combine(Origem, "um.txt")))
        Assert.True(File.Exists(Path.Combine(Destino, Mes, "dois.txt")))
    End Sub
End Class
