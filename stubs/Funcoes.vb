' Working replacement for the Icraft.IcftBase library, which can't be had here:
' only the members that MovePorMes calls.
Imports System.IO

Namespace Icraft.IcftBase

    Public Enum ExibeSegsOpc
        HRS
    End Enum

    Public Module Funcoes

        ' Texto sem as aspas duplas que o envolvem.
        Public Function SemAspas(ByVal Texto As String) As String
            If Texto.Length >= 2 AndAlso Texto.StartsWith("""") AndAlso Texto.EndsWith("""") Then
                Return Texto.Substring(1, Texto.Length - 2)
            End If
            Return Texto
        End Function

        ' Caminho de Nome dentro de Pasta, com um único separador entre eles.
        Public Function FileExpr(ByVal Pasta As String, ByVal Nome As String) As String
            Return Path.Combine(Pasta, Nome)
        End Function

        ' Segundos exibidos como hh:mm:ss.
        Public Function ExibeSegs(ByVal Segs As Long, ByVal Opc As ExibeSegsOpc) As String
            Return Format(Segs \ 3600, "00") + ":" + Format((Segs Mod 3600) \ 60, "00") + ":" + Format(Segs Mod 60, "00")
        End Function
    End Module
End Namespace
