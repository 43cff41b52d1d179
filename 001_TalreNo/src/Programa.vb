''' <summary>
''' Início do serviço de gravação multilinhas: grava até ser parado (Ctrl+C)
''' </summary>
Module Programa
    Sub Main()
        Dim Parar As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               Parar.Set()
                                           End Sub
        Dim Gerente As New GerenteDeGravacao()
        Gerente.InicieGravacaoMultiLinhas()
        Console.WriteLine("Gravação multilinhas iniciada. Ctrl+C para parar.")
        Parar.WaitOne()
        Gerente.GereOcorrenciaFinalizacaoSoftwareGravacao()
    End Sub
End Module
