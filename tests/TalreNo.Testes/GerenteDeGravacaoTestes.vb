Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Lansaro_Componentes
Imports Lansaro_Componentes.Enumeradores
Imports Lansaro_Componentes.ObjetosDeNegocio
Imports Lansaro_Componentes.Servicos
Imports Lansaro_Componentes.Utilidades
Imports Xunit

''' <summary>
''' Cada trabalho do serviço de gravação, pelo GerenteDeGravacao como o início o liga, com
''' pacotes UDP reais em 127.0.0.1. Cada teste usa canais e seriais só seus.
''' </summary>
Public Class GerenteDeGravacaoTestes
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so each test's managers
    ''' stop before the next test changes the data folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        PareOsGerentes()
    End Sub

    <Fact>
    Public Sub LigacaoEhGravadaEmWavComOAudioERegistradaNoStop()
        Dim Porta As Integer = NovaPastaDeDados()
        Inicie()
        ' Thirty frames of 160 bytes, so the WAV data must hold exactly these 4800 bytes.
        Dim Audio As Byte() = EnvieLigacao(Porta, 1, "EVO0001", 30)

        Assert.True(Espere(Function() LigacoesDoCanal(1).Count = 1))
        Dim Lig As Ligacao = LigacoesDoCanal(1)(0)
        Assert.Equal("EVO0001", Lig.SerialDoHardware)
        Assert.Equal(OcorrenciasDoSistema.Sucesso, CType(Lig.CodigoOcorrenciaDuranteGravacao, OcorrenciasDoSistema))
        ' Recordings go into a per-day subfolder named yyyyMMdd.
        Assert.Equal(Path.Combine(Dados.Pasta(), "Gravacoes", Now.ToString("yyyyMMdd")), Path.GetDirectoryName(Lig.NomeDoArquivo))
        Assert.EndsWith(".wav", Lig.NomeDoArquivo)
        Dim Wav As Byte() = File.ReadAllBytes(Lig.NomeDoArquivo)
        Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(Wav, 0, 4))
        ' Skipping a 44-byte header leaves only the sample data, which must match what was sent
        ' with nothing added or dropped.
        Assert.Equal(Audio, Wav.Skip(44).ToArray())
        ' No .rec file may remain once the call has ended.
        Assert.Empty(ArquivosGravados(".rec"))
    End Sub

    <Fact>
    Public Sub BinaChegaALigacaoEAoServidorDeIntegracao()
        Dim Porta As Integer = NovaPastaDeDados()
        Using Servidor As UdpClient = NovoServidorDeIntegracao()
            Inicie()
            ' These four packets use the form the Amostras comment warns about: "b" at byte 2, on
            ' channel 2 (wire byte 1). Byte 4 goes from 0 to 3 across them.
            Envie(Porta, New Byte() {10, 1, Asc("b"), 1, 0})
            Envie(Porta, New Byte() {10, 1, Asc("b"), 17, 1})
            Envie(Porta, New Byte() {10, 1, Asc("b"), 2, 2})
            Envie(Porta, New Byte() {10, 1, Asc("b"), 10, 3})
            ' The 700 ms pause comes between the caller-ID packets and the call they are expected
            ' to join.
            Threading.Thread.Sleep(700)
            EnvieLigacao(Porta, 2, "EVO0002", 10)

            ' Both messages must arrive at the integration server within the 8 s receive timeout.
            Dim Mensagens As List(Of String) = RecebaMensagens(Servidor, "BINA;", "CHAMADA_FINALIZADA;")
            Assert.Contains("BINA;2;120", Mensagens)
            Assert.True(Espere(Function() LigacoesDoCanal(2).Count = 1))
            Assert.Contains("CHAMADA_FINALIZADA;2;" & LigacoesDoCanal(2)(0).NomeDoArquivo, Mensagens)
            Assert.Equal(3, LigacoesDoCanal(2)(0).ListaDeBinas.Count)
            Assert.Equal(2, LigacoesDoCanal(2)(0).TipoLigacao)
        End Using
    End Sub

    <Fact>
    Public Sub CanalDesabilitadoNaoEhGravado()
        Dim Porta As Integer = NovaPastaDeDados()
        ' The channel is registered as disabled before the manager starts.
        UtilCanal.CadastreCanalDeGravacao(3, False)
        Inicie()
        EnvieLigacao(Porta, 3, "EVO0003", 10)
        ' A fixed wait stands in for polling here, because the test checks that nothing appears.
        Threading.Thread.Sleep(1500)

        Assert.Empty(LigacoesDoCanal(3))
        Assert.Empty(ArquivosGravados(".wav"))
        Assert.Empty(ArquivosGravados(".rec"))
    End Sub

    <Fact>
    Public Sub TensaoBaixaEncerraALigacaoComLinhaDesconectadaPassadosVinteSegundos()
        Dim Porta As Integer = NovaPastaDeDados()
        Dim Inicio As Date = Now
        Inicie()
        ' Sent in order: type 11, one audio frame, then type 14. One second later no call may be
        ' registered.
        Envie(Porta, PacoteComSerial(11, 4, "EVO0004"))
        Envie(Porta, PacoteDeAudio(4, Amostras(160, 0)))
        Envie(Porta, PacoteComSerial(14, 4, "EVO0004"))
        Threading.Thread.Sleep(1000)
        Assert.Empty(LigacoesDoCanal(4))

        ' Type-12 packets keep going out on every poll until more than 21.5 s have passed since
        ' Inicio. That is past the twenty seconds in the test name. The return value is ignored
        ' because the condition depends only on time.
        Espere(Function()
                   Envie(Porta, PacoteComSerial(12, 4, "EVO0004"))
                   Return (Now - Inicio).TotalSeconds > 21.5
               End Function, 30)
        ' A second type 14 after the wait is what must close the call.
        Envie(Porta, PacoteDeAudio(4, Amostras(160, 1)))
        Envie(Porta, PacoteComSerial(14, 4, "EVO0004"))

        Assert.True(Espere(Function() LigacoesDoCanal(4).Count = 1))
        Assert.Equal(OcorrenciasDoSistema.Linha_Desconectada, CType(LigacoesDoCanal(4)(0).CodigoOcorrenciaDuranteGravacao, OcorrenciasDoSistema))
        Assert.Contains(OcorrenciasDoSerial("EVO0004"), Function(o) o.Tipo = OcorrenciasDoSistema.Linha_Desconectada AndAlso o.Canal = 4)
    End Sub

    <Fact>
    Public Sub GravadorQueSeCalaEncerraSuasLigacoesRegistraEAvisaAPercaDeConexao()
        Dim Porta As Integer = NovaPastaDeDados()
        Using Smtp As New ServidorSmtp()
            Dim Config As New ServicoDeConfiguracaoDeNotificacao()
            ' Notification settings are saved before the manager starts, with an e-mail setup
            ' aimed at the local SMTP server.
            Config.SalveConfiguracaoDeNotificacaoEvoIP(New NotificacaoEvoIP(True, False, False, False))
            Config.SalveConfiguracaoDeEmail(New ConfiguracaoDeEmail With {.ProdutoLansaro = ProdutosLansaro.IP_EVO, .Remetente = "gravador@teste.local",
                .Smtp = "127.0.0.1", .Porta = Smtp.Porta.ToString(), .ListaDeDestinatarios = New List(Of String) From {"supervisor@teste.local"}})
            Inicie()
            Envie(Porta, PacoteComSerial(11, 5, "EVO0005"))
            ' After ten frames the channel goes silent. The call has no closing packet, so only
            ' the silence can end it.
            For q As Integer = 0 To 9
                Envie(Porta, PacoteDeAudio(5, Amostras(160, q)))
            Next

            ' The wait is the service's silence threshold plus 5 s of margin.
            Assert.True(Espere(Function() LigacoesDoCanal(5).Count = 1, UDPServidor.SEGUNDOS_SEM_PACOTES + 5))
            Assert.Equal(OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware, CType(LigacoesDoCanal(5)(0).CodigoOcorrenciaDuranteGravacao, OcorrenciasDoSistema))
            Assert.True(Espere(Function() OcorrenciasDoSerial("EVO0005").Count = 2))
            Dim Tipos As List(Of Integer) = OcorrenciasDoSerial("EVO0005").Select(Function(o) o.Tipo).ToList()
            ' Both occurrences carry the serial, and the reconnection is stored before the
            ' interruption.
            Assert.Equal(New Integer() {OcorrenciasDoSistema.Conexao_Reestabelecida_com_Hardware, OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware}, Tipos)
            Dim Conexao As ConexaoDeHardware = Dados.LeiaLista(Of ConexaoDeHardware)("ConexoesDeHardware").Single(Function(h) h.SerialHardware = "EVO0005")
            Assert.False(Conexao.EstaConectado)
            ' The warning e-mail must mention the serial of the recorder that went silent.
            Assert.Contains(Smtp.Mensagens, Function(m) m.Contains("EVO0005"))
        End Using
    End Sub

    <Fact>
    Public Sub DuracaoMaximaEncerraALigacao()
        ' With a maximum of 1, the 60–62 s assertion below shows the maximum is counted as one
        ' minute.
        Dim Porta As Integer = NovaPastaDeDados(TempoMaximo:=1)
        Inicie()
        Envie(Porta, PacoteComSerial(11, 6, "EVO0006"))
        Dim Inicio As Date = Now
        ' Feeds audio and type-12 packets every ~250 ms until the call is registered or 70 s pass.
        ' If the call never appears, First() below throws.
        Do While LigacoesDoCanal(6).Count = 0 AndAlso (Now - Inicio).TotalSeconds < 70
            Envie(Porta, PacoteDeAudio(6, Amostras(160, 0)))
            Envie(Porta, PacoteComSerial(12, 6, "EVO0006"))
            Threading.Thread.Sleep(250)
        Loop
        Envie(Porta, PacoteComSerial(11, 6, "EVO0006"))

        Dim Lig As Ligacao = LigacoesDoCanal(6).First()
        Assert.Equal(OcorrenciasDoSistema.Gravacao_Interrompida_Pela_Duracao_Maxima_Da_Gravacao, CType(Lig.CodigoOcorrenciaDuranteGravacao, OcorrenciasDoSistema))
        Assert.InRange((Lig.DataDeFimDaLigacao - Lig.DataDeInicioLigacao).TotalSeconds, 60, 62)
    End Sub

    <Fact>
    Public Sub DuracaoMaximaZeroNaoEncerraALigacao()
        ' A maximum of 0 sets no limit, so the call ends normally with Sucesso and all its audio.
        Dim Porta As Integer = NovaPastaDeDados(TempoMaximo:=0)
        Inicie()
        Dim Audio As Byte() = EnvieLigacao(Porta, 14, "EVO0014", 30)

        Assert.True(Espere(Function() LigacoesDoCanal(14).Count = 1))
        Dim Lig As Ligacao = LigacoesDoCanal(14)(0)
        Assert.Equal(OcorrenciasDoSistema.Sucesso, CType(Lig.CodigoOcorrenciaDuranteGravacao, OcorrenciasDoSistema))
        Assert.Equal(Audio, File.ReadAllBytes(Lig.NomeDoArquivo).Skip(44).ToArray())
    End Sub

    <Fact>
    Public Sub DoisSeriaisNoMesmoCanalNaoSaoGravados()
        Dim Porta As Integer = NovaPastaDeDados()
        Inicie()
        Envie(Porta, PacoteComSerial(11, 7, "EVO0007"))
        ' A second serial is announced on channel 7 before the call, which creates the conflict.
        Envie(Porta, PacoteComSerial(11, 7, "EVO0107"))
        EnvieLigacao(Porta, 7, "EVO0007", 10)
        Threading.Thread.Sleep(1500)

        Assert.Empty(LigacoesDoCanal(7))
        Assert.Empty(ArquivosGravados(".wav"))
        ' The log lists the later serial first, and the assertion depends on that order.
        Assert.Contains("Conflito canal 7 - seriais: EVO0107,EVO0007", File.ReadAllText(Path.Combine(Dados.Pasta(), "Sistema.log")))
    End Sub

    <Fact>
    Public Sub EscutaEmTempoRealRecebeOAudioDoCanal()
        Dim Porta As Integer = NovaPastaDeDados()
        Using Supervisor As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Supervisor.Client.ReceiveTimeout = 8000
            Dim Solicitacao As New EscutaTempoReal With {.Canal = 8, .IPSolicitante = "127.0.0.1",
                .Porta = CType(Supervisor.Client.LocalEndPoint, IPEndPoint).Port}
            ' The listening request is saved before the manager starts and points at the
            ' supervisor socket.
            Dados.Grave("EscutaEmTempoReal", New List(Of EscutaTempoReal) From {Solicitacao})
            Inicie()
            ' 260 frames make 41600 bytes. Only a full 40000-byte block, the first 250 frames, is
            ' expected in the first datagram.
            Dim Audio As Byte() = EnvieLigacao(Porta, 8, "EVO0008", 260)

            Dim Recebido As Byte() = Supervisor.Receive(New IPEndPoint(IPAddress.Any, 0))
            Assert.Equal(40000, Recebido.Length)
            Assert.Equal(Audio.Take(40000), Recebido)
        End Using
    End Sub

    <Fact>
    Public Sub LigacoesEmAndamentoMostramOCanalGravandoEDepoisParado()
        Dim Porta As Integer = NovaPastaDeDados()
        Inicie()
        Envie(Porta, PacoteComSerial(11, 9, "EVO0009"))
        Dim EmAndamento As Func(Of LigacaoEmAndamento) =
            Function() If(UtilLigacaoEmAndamento.ObtenhaXmlListaDeLigacoes(ProdutosLansaro.TalreNo), New List(Of LigacaoEmAndamento)).FirstOrDefault(Function(l) l.NumeroDoCanal = 9)
        ' Audio is sent on every poll until channel 9 shows it is recording and holding the call
        ' in memory.
        Assert.True(Espere(Function()
                               Envie(Porta, PacoteDeAudio(9, Amostras(160, 0)))
                               Dim L As LigacaoEmAndamento = EmAndamento()
                               Return L IsNot Nothing AndAlso L.EstaGravando AndAlso L.ChamadaEmMemoria
                           End Function))
        ' The file name ends in .rec while the recording is still open.
        Assert.EndsWith(".rec", EmAndamento().NomeDoArquivo)

        Envie(Porta, PacoteComSerial(11, 9, "EVO0009"))
        ' After type 11, type-12 packets are sent until the channel shows it is not recording. The
        ' serial is still on the entry.
        Assert.True(Espere(Function()
                               Envie(Porta, PacoteComSerial(12, 9, "EVO0009"))
                               Dim L As LigacaoEmAndamento = EmAndamento()
                               Return L IsNot Nothing AndAlso Not L.EstaGravando
                           End Function))
        Assert.Equal("EVO0009", EmAndamento().SerialDoHardWare)
    End Sub

    <Fact>
    Public Sub InicioGravaAteSerParadoERegistraInicioEFimDoSoftware()
        Dim Porta As Integer = NovaPastaDeDados()
        ' Runs the built service assembly as a child process. It inherits this process's
        ' environment, so it uses the same data folder.
        Dim Info As New ProcessStartInfo("dotnet", """" & GetType(TalreNo.GerenteDeGravacao).Assembly.Location & """") With {.UseShellExecute = False}
        Using Processo As Process = Process.Start(Info)
            Dim Log As String = Path.Combine(Dados.Pasta(), "Sistema.log")
            ' The log line shows the configuration has loaded. The extra 500 ms follows before any
            ' packets are sent.
            Assert.True(Espere(Function() File.Exists(Log) AndAlso File.ReadAllText(Log).Contains("Configurações Carregadas")))
            Threading.Thread.Sleep(500)
            EnvieLigacao(Porta, 10, "EVO0010", 10)
            Assert.True(Espere(Function() LigacoesDoCanal(10).Count = 1))

            ' SIGINT reaches the .NET runtime as Console.CancelKeyPress, which lets Main record
            ' the shutdown before it exits.
            Process.Start("kill", "-INT " & Processo.Id).WaitForExit()
            Assert.True(Processo.WaitForExit(10000))
        End Using
        ' The software start and stop occurrences have an empty serial, and they must appear in
        ' that order with no others.
        Dim Tipos As List(Of Integer) = OcorrenciasDoSerial(String.Empty).Select(Function(o) o.Tipo).ToList()
        Assert.Equal(New Integer() {OcorrenciasDoSistema.Inicializacao_Software, OcorrenciasDoSistema.Finalizacao_Software}, Tipos)
    End Sub

    <Fact>
    Public Sub LigacaoMaisCurtaQueOTempoMinimoNaoEhGuardadaNemRegistrada()
        ' The 10-frame call is sent in well under the 30-second minimum, so it is neither kept nor
        ' recorded.
        Dim Porta As Integer = NovaPastaDeDados(TempoMinimo:=30)
        Inicie()
        EnvieLigacao(Porta, 11, "EVO0011", 10)
        Threading.Thread.Sleep(1500)

        Assert.Empty(LigacoesDoCanal(11))
        Assert.Empty(ArquivosGravados(".wav"))
        Assert.Empty(ArquivosGravados(".rec"))
    End Sub

    <Fact>
    Public Sub SemConfiguracaoDeGravacaoNadaEhGravado()
        Dim Porta As Integer = NovaPastaDeDados()
        ' The recording configuration is removed after the folder is made, so the manager starts
        ' without it.
        Dados.Remova("ConfiguracaoGravacao")
        Inicie()
        EnvieLigacao(Porta, 12, "EVO0012", 10)
        Threading.Thread.Sleep(1000)

        Assert.Empty(LigacoesDoCanal(12))
        Assert.Contains("As configurações de gravação não foram efetuadas", File.ReadAllText(Path.Combine(Dados.Pasta(), "Sistema.log")))
    End Sub

    <Fact>
    Public Sub LigacoesDaExecucaoAnteriorVoltamAoArquivoComoParadas()
        NovaPastaDeDados()
        Dim Anterior As New LigacaoEmAndamento With {.Produto = ProdutosLansaro.TalreNo, .NumeroDoCanal = 13, .EstaGravando = True, .ChamadaEmMemoria = True, .SerialDoHardWare = "EVO0013"}
        ' Stores an entry from an earlier run for channel 13, still marked as recording and in
        ' memory, before the manager starts.
        UtilLigacaoEmAndamento.GereXmlListaDeLigacoes(ProdutosLansaro.TalreNo, New Dictionary(Of Integer, LigacaoEmAndamento) From {{13, Anterior}}, Nothing)
        Inicie()

        ' At start the manager must rewrite that entry as stopped and no longer in memory.
        Assert.True(Espere(Function()
                               Dim L As LigacaoEmAndamento = UtilLigacaoEmAndamento.ObtenhaXmlListaDeLigacoes(ProdutosLansaro.TalreNo).FirstOrDefault(Function(x) x.NumeroDoCanal = 13)
                               Return L IsNot Nothing AndAlso Not L.EstaGravando AndAlso Not L.ChamadaEmMemoria
                           End Function))
    End Sub
End Class
