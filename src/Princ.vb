' Moves, or with -naoelimina copies, each file and each subdirectory found directly under the
' source folder into a year-month folder under the destination, but only when its last write time
' is more than QtdLocal months old. Main reads the options into the module fields, checks both
' folders, then hands every top-level file and then every top-level directory to TrataElem.
' TrataElem reads Elimina, QtdLocal and Destino, and increments the two shared counters that Main
' prints at the end. Because whole subdirectories are handled as single items, their contents are
' judged by the directory's own date.
Imports System.IO
Imports Icraft.IcftBase

Module Princ
    Public Help As Boolean = False
    Public QtdLocal As Integer = 0
    Public Origem As String = ""
    Public Destino As String = ""

    ''' <summary>
    ''' True means items are moved, so they disappear from the source; -naoelimina sets it False,
    ''' and items are then copied and left in place.
    ''' </summary>
    Dim Elimina As Boolean = True

    ''' <summary>
    ''' These count only items whose transfer finished without an exception, because the increment
    ''' comes after the move or copy.
    ''' </summary>
    Dim QtdMovidosDirs As Integer = 0
    Dim QtdMovidosArqs As Integer = 0


    ' *********************************************************************************
    ' Procedure:      Main
    ' Description:    Inicialização
    ' Created:        16/06/2025
    Public Sub Main()

        Dim sArg As String
        Dim args As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

        Dim dtaInicio As Date

        ' *** Analisando argumentos no formato -arg valor -arg2 valor ...
        For I As Integer = 0 To args.Count - 1
            ' Options are matched case-insensitively once SemAspas has been applied, so -Origem
            ' and -ORIGEM both work.
            sArg = SemAspas(args(I)).ToLower

            Select Case sArg
                Case "-qtdlocal"
                    ' CInt throws on a non-numeric value, and nothing in Main catches it.
                    QtdLocal = CInt(SemAspas(args(I + 1)))
                Case "-origem"
                    Origem = SemAspas(args(I + 1))
                Case "-destino"
                    Destino = SemAspas(args(I + 1))
                Case "-naoelimina"
                    Elimina = False
                Case "-help"
                    Help = True
            End Select
            ' Advancing the loop variable skips the token after an option that takes a value;
            ' -naoelimina and -help take none.
            If sArg <> "-naoelimina" And sArg <> "-help" Then I += 1
        Next

        Console.WriteLine(vbCrLf + vbCrLf + "MovePorMes - V01.00 - Copia de arquivos organizando por mês" + vbCrLf)

        ' *** Exibir help
        If Help Or args.Count = 0 Then
            Dim Msg As String
            Msg = ""
            Msg += "     Modo de usar (exemplo)......................................." + vbCrLf
            Msg += "     mostrar help:               -help" + vbCrLf + vbCrLf
            Msg += "     Quantidade de meses que serão deixados no diretório de origem:" + vbCrLf
            Msg += "                                 -qtdlocal 1 (default são três meses)" + vbCrLf + vbCrLf
            Msg += "     Diretório de origem:        -origem ""c:\origem""" + vbCrLf
            Msg += "     Diretório de destino:       -destino ""d:\destino""" + vbCrLf
            Msg += "     Evita eliminação(apenas copia):  -naoelimina" + vbCrLf
            Msg += vbCrLf
            Console.WriteLine(Msg)
            End
        End If

        If Not Directory.Exists(Origem) Then
            Console.WriteLine("[ERRO] Favor informar um diretório de origem válido (param -origem).")
            End
        End If

        If Not Directory.Exists(Destino) Then
            Console.WriteLine("[ERRO] Favor informar diretório de destino válido (param -destino).")
            End
        End If

        ' Timing starts only after validation, so the elapsed time covers just the transfer work.
        dtaInicio = Now

        ' A value of 0, whether omitted or passed explicitly, becomes 3, while any non-zero value
        ' is kept as given.
        If QtdLocal = 0 Then
            Console.WriteLine("[AVISO] Quantidade de meses para armazenamento local não informada. Assumido valor padrão de 3 meses.")
            QtdLocal = 3
        End If

        Dim ListaElems As String()

        ' ******************************************************
        '          Tratamento de arquivos no diretório
        ' ******************************************************
        ListaElems = Directory.GetFiles(Origem, "*.*")
        For Each Elem In ListaElems
            TrataElem(Elem)
        Next

        ' ******************************************************
        '          Tratamento de arquivos de subdiretórios
        ' ******************************************************
        ListaElems = Directory.GetDirectories(Origem, "*")
        For Each Elem In ListaElems
            TrataElem(Elem)
        Next


        Console.WriteLine(vbCrLf + "[INFO] Total de arquivos " + CStr(IIf(Elimina, "movidos", "copiados")) + " (da origem):    " + CStr(QtdMovidosArqs))
        Console.WriteLine("[INFO] Total de diretórios " + CStr(IIf(Elimina, "movidos", "copiados")) + " (da origem):  " + CStr(QtdMovidosDirs))
        Console.WriteLine("[INFO] Tempo decorrido:                          " + ExibeSegs(DateDiff(DateInterval.Second, dtaInicio, Now), ExibeSegsOpc.HRS))
    End Sub

    Sub TrataElem(ByVal Elem As String)
        Try
            Dim Diff As Integer
            Dim Dt As Date
            Dim Tipo As String = ""

            ' Items are classified as file ("A") or directory ("D") here, and an item that
            ' vanished since listing is reported and skipped.
            If File.Exists(Elem) Then
                Dim fQuery As New System.IO.FileInfo(Elem)
                Dt = fQuery.LastWriteTime
                Tipo = "A"
            ElseIf Directory.Exists(Elem) Then
                Dim fQuery As New System.IO.DirectoryInfo(Elem)
                Dt = fQuery.LastWriteTime
                Tipo = "D"
            Else
                Console.WriteLine("[ERRO] Elemento '" + Elem + "' não encontrado.")
                Exit Sub
            End If

            ' Both dates are reduced to whole days, and DateDiff by month then counts
            ' calendar-month boundaries crossed, not elapsed 30-day spans. An item written in
            ' January, checked in April, gives 3; with QtdLocal 3 that is not greater, so the item
            ' stays.
            Diff = DateDiff(DateInterval.Month, CDate(Format(Dt, "yyyy-MM-dd")), CDate(Format(Now, "yyyy-MM-dd")))

            If Diff > QtdLocal Then
                ' *** Envia para o diretório de destino
                Dim PathTmp As String
                Dim ElemTmp As String
                Dim DiretTmp As String

                ' The destination subfolder name comes from the item's own last-write year and
                ' month, so items from the same month are grouped together.
                PathTmp = Format(Dt, "yyyy-MM")

                DiretTmp = FileExpr(Destino, PathTmp)

                If Not Directory.Exists(DiretTmp) Then
                    Directory.CreateDirectory(DiretTmp)
                End If
                ' The item keeps its own name inside the month folder.
                ElemTmp = FileExpr(DiretTmp, Path.GetFileName(Elem))
                If Tipo = "A" Then
                    If Elimina Then
                        File.Move(Elem, ElemTmp)
                    Else
                        ' File.Copy without an overwrite flag throws if the target already exists;
                        ' the Catch below logs it and the counter is not incremented.
                        File.Copy(Elem, ElemTmp)
                    End If
                    QtdMovidosArqs += 1
                Else
                    If Elimina Then
                        Directory.Move(Elem, ElemTmp)
                    Else
                        ' *** Copiando diretório
                        Dim objDirTmp As New DirReplica(Elem, ElemTmp, True)
                        objDirTmp.Executa()
                        Console.WriteLine(objDirTmp.LogDetalhado)

                        objDirTmp = Nothing
                    End If
                    QtdMovidosDirs += 1
                End If

                Console.WriteLine("[INFO] Movido '" + Elem + "' para '" + ElemTmp + "'.")
            End If
        Catch ex As Exception
            Console.WriteLine("[ERRO] Erro ao tratar elemento '" + Elem + "': " + ex.Message + ".")
        End Try
    End Sub
End Module
