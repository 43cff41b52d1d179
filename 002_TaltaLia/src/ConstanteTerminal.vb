''' <summary>
''' Mensagens do terminal
''' </summary>
Public Module ConstanteTerminal
    Public Const MSG_ERRO_ABRIR_PORTA As String = "Não foi possível abrir a porta serial. Verifique a porta e a taxa de transferência."
End Module
