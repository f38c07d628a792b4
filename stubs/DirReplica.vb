' Working replacement for the Icraft.IcftBase library, which can't be had here:
' only the members that MovePorMes calls.
Imports System.IO

Namespace Icraft.IcftBase

    ' Copia um diretório para um novo destino, com ou sem seus subdiretórios.
    Public Class DirReplica
        Private Origem As String
        Private Destino As String
        Private Subdirs As Boolean

        Public LogDetalhado As String = ""

        Public Sub New(ByVal Origem As String, ByVal Destino As String, ByVal Subdirs As Boolean)
            Me.Origem = Origem
            Me.Destino = Destino
            Me.Subdirs = Subdirs
        End Sub

        Public Sub Executa()
            Copia(Origem, Destino)
        End Sub

        Private Sub Copia(ByVal DirOrigem As String, ByVal DirDestino As String)
            Directory.CreateDirectory(DirDestino)
            LogDetalhado += "[INFO] Criado diretório para '" + DirOrigem + "' em '" + DirDestino + "'." + vbCrLf
            For Each Arq In Directory.GetFiles(DirOrigem)
                Dim ArqDestino As String = Path.Combine(DirDestino, Path.GetFileName(Arq))
                File.Copy(Arq, ArqDestino)
                LogDetalhado += "[INFO] Copiado '" + Arq + "' para '" + ArqDestino + "'." + vbCrLf
            Next
            If Subdirs Then
                For Each SubDir In Directory.GetDirectories(DirOrigem)
                    Copia(SubDir, Path.Combine(DirDestino, Path.GetFileName(SubDir)))
                Next
            End If
        End Sub
    End Class
End Namespace
