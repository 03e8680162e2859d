' "esperar": runs until its input closes; otherwise prints Varias.PrevInstance.
Module Programa
    Sub Main(args As String())
        If args.Length > 0 AndAlso args(0) = "esperar" Then
            System.Console.WriteLine("listo")
            System.Console.In.ReadToEnd()
        Else
            System.Console.Write(zendaVex.Utilidades.Varias.PrevInstance())
        End If
    End Sub
End Module
