Imports Lansaro_Componentes
Imports Lansaro_Componentes.ObjetosDeNegocio
Imports Lansaro_Componentes.Utilidades
Imports Lansaro_Componentes.Enumeradores
Imports Lansaro_Componentes.Servicos
Imports System.IO
Imports System.Timers
Public Class GerenteDeGravacao
    Private _ConfiguracaoGravacao As ConfiguracaoGravacao
    Private _ConfiguracaoMultiLinhas As ConfiguracaoMultilinhas
    ''' <summary>
    ''' Per-channel recording settings loaded at start-up. Nothing else in this class reads the
    ''' list.
    ''' </summary>
    Private _ConfigCanalGravacao As List(Of ConfiguracaoCanalGravacao)
    ''' <summary>
    ''' Declared WithEvents so that its RecebaBuffer and VerifiqueConexaoHardware events reach the
    ''' handlers of the same names declared with Handles below.
    ''' </summary>
    Private WithEvents _UDP As UDPServidor = Nothing

    ''' <summary>
    ''' Active calls keyed by 1-based channel number. A channel with no entry has no call in
    ''' progress, so the next audio frame on it starts a new call. FinalizeGravacao removes the
    ''' entry.
    ''' </summary>
    Private _DicDeLigacoes As Dictionary(Of Integer, Ligacao)
    ''' <summary>
    ''' Hardware serial to the channels that stop frames from that serial have reported. It is
    ''' filled only by AdicioneCanaisEmConflito. It is used to resolve a channel's serial and to
    ''' detect two serials reporting the same channel.
    ''' </summary>
    Private _DicDeCanalPorSerial As Dictionary(Of String, List(Of Integer))
    ''' <summary>
    ''' Channel to the serials that report it. A channel counts as in conflict only when its list
    ''' holds more than one serial. Audio on such a channel is ignored by TrateAudio.
    ''' </summary>
    Private _DicDeCanaisEmConflito As Dictionary(Of Integer, List(Of String))
    ''' <summary>
    ''' Audio per channel with the two header bytes of each frame stripped. Bytes accumulate here
    ''' until QUANTIDADE_BYTES_ACUMULADOS is reached or the call ends. The entry is then written to
    ''' the WAV file and removed.
    ''' </summary>
    Private _DicDeBuffersNaoEnviados As Dictionary(Of Integer, Byte())
    ''' <summary>
    ''' Enabled flag per channel, loaded from the channel service. A channel missing from this
    ''' dictionary is treated as enabled by CanalEstaHabilitado.
    ''' </summary>
    Private _DicCanaisHabilitados As Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' Snapshot of each channel's state that RegistraXml writes out as the in-progress XML list.
    ''' Entries are replaced (upserted) by channel and are never removed here.
    ''' </summary>
    Private _DicLigacoesEmAndamento As Dictionary(Of Integer, LigacaoEmAndamento)
    Private _DicTimerBinaIntegracao As Dictionary(Of Integer, TimerBinaIntegracao)

    ''' <summary>
    ''' Write threshold in bytes. For example, 322-byte frames carry 320 audio bytes each, so the
    ''' 125th frame reaches 40000 bytes and triggers a write.
    ''' </summary>
    Private Const QUANTIDADE_BYTES_ACUMULADOS As Integer = 40000
    ''' <summary>
    ''' Current occurrence code per channel. The dictionary is created lazily by the occurrence
    ''' helpers, since the constructor does not build it. A missing entry reads as Sucesso.
    ''' </summary>
    Private _DicionarioDeOcorrencias As Dictionary(Of Integer, Integer)
    Private _IniciouUDP As Boolean = False
    ''' <summary>
    ''' Fires every 900 ms to set _AtualizeXmlLigEmAndamento. This limits XML writes to at most one
    ''' per tick, and the write itself happens only when traffic calls RegistraXml.
    ''' </summary>
    Private _TimerAtualizeXml As Timer
    Private _AtualizeXmlLigEmAndamento As Boolean = True
    ''' <summary>
    ''' Set for the length of a write so that a RegistraXml call arriving meanwhile skips instead of
    ''' writing the file twice.
    ''' </summary>
    Private _AtualizandoXmlLigEmAndamento As Boolean = False
    ''' <summary>
    ''' Allows only one line-down handling at a time. The notification thread clears it when it
    ''' finishes.
    ''' </summary>
    Private _EnviandoNotificacao As Boolean
    ''' <summary>
    ''' Count of protocols created in this run. It is added to ultimocodigoProtocolo, the last code
    ''' read at start-up, to number the next protocol.
    ''' </summary>
    Private codigoProtocolo As Integer
    Private ultimocodigoProtocolo As Integer
    Private _ehReinicioAtualizeXml As Boolean
    ''' <summary>
    ''' Time of the last line-down handling. Frame types 11 and 14 are ignored for line-down
    ''' purposes until more than 20 seconds have passed since it.
    ''' </summary>
    Private _UltimaNotificacao As Date = Now()
    Private _SrvEscutaTempoReal As ServicoDeEscutaEmTempoReal = Nothing
    Private _SrvDeOcorrencia As ServicoDeOcorrencia
    Private _ServicoConHardware As ServicoDeConexaoDeHardware
    Private _SrvDeLigacao As ServicoDeLigacao = Nothing
    Private _SrvIntegracao As ServicoDeIntegracao = Nothing
    Private _UDPTempoReal As UDPEscutaTempoReal = Nothing
    Private _ServicoDeNotificacao As ServicoDeNotificacao = Nothing

    ''' <summary>
    ''' Builds the state dictionaries and starts the XML timer before the UDP server exists, so no
    ''' frame can arrive before the dictionaries do. _DicionarioDeOcorrencias is left Nothing and
    ''' created on first use.
    ''' </summary>
    Public Sub New()
        _DicDeLigacoes = New Dictionary(Of Integer, Ligacao)()

        _DicDeCanalPorSerial = New Dictionary(Of String, List(Of Integer))()
        _DicDeCanaisEmConflito = New Dictionary(Of Integer, List(Of String))()
        _DicDeBuffersNaoEnviados = New Dictionary(Of Integer, Byte())()
        _DicCanaisHabilitados = New Dictionary(Of Integer, Boolean)()
        _DicLigacoesEmAndamento = New Dictionary(Of Integer, LigacaoEmAndamento)()
        _DicTimerBinaIntegracao = New Dictionary(Of Integer, TimerBinaIntegracao)()
        InicieTimers()
        _UDP = New UDPServidor()
    End Sub
#Region "Timers"
    Private Sub InicieTimers()
        ConfigureTimerAtualizeXml()
    End Sub
    ''' <summary>
    ''' Stopping here goes through ConfigureTimerAtualizeXml, which replaces an existing timer with
    ''' a new started one. On failure it starts the timers again.
    ''' </summary>
    Private Sub FinalizeTimers()
        Try
            ConfigureTimerAtualizeXml()
        Catch ex As Exception
            InicieTimers()
        End Try
    End Sub
#Region "Timer Atualiza XML"
    ''' <summary>
    ''' When the timer is Nothing, the Else branch assigns a bare Timer, marks the call as a restart
    ''' and recurses. The recursive call then sees a non-Nothing timer and builds the working one
    ''' with its 900 ms interval and handler. The flag stops that recursion from repeating and is
    ''' always cleared on exit.
    ''' </summary>
    Private Sub ConfigureTimerAtualizeXml()
        Try
            If _TimerAtualizeXml IsNot Nothing Then
                _TimerAtualizeXml = New Timers.Timer()
                _TimerAtualizeXml.Interval = 900
                ' AtualizeXmlSupervisor takes no arguments. VB's relaxed delegate conversion lets
                ' it handle Elapsed, which runs on a thread-pool thread.
                AddHandler _TimerAtualizeXml.Elapsed, _
                    AddressOf AtualizeXmlSupervisor
                _TimerAtualizeXml.Start()
            Else
                If Not _ehReinicioAtualizeXml Then
                    _ehReinicioAtualizeXml = True
                    _TimerAtualizeXml = New Timers.Timer()
                    ConfigureTimerAtualizeXml()
                End If
            End If
            _ehReinicioAtualizeXml = False
        Catch ex As Exception
            _ehReinicioAtualizeXml = False
        End Try
    End Sub
    ''' <summary>
    ''' If starting fails (for example, the timer is Nothing), the timer is rebuilt, and the rebuild
    ''' also starts it.
    ''' </summary>
    Private Sub InicieTimerAtualizeXml()
        Try
            _TimerAtualizeXml.Start()
        Catch ex As Exception
            ConfigureTimerAtualizeXml()
        End Try
    End Sub
    Private Sub FinalizaTimerAtualizeXml()
        Try
            _TimerAtualizeXml.Stop()
        Catch ex As Exception
            ConfigureTimerAtualizeXml()
        End Try
    End Sub
#End Region
#End Region
#Region "Inicializadores De Gravação"
    ''' <summary>
    ''' Closes any previous UDP connections before listening again on the configured port, so a
    ''' repeated start does not leave two listeners. Reads both configuration fields, so it throws
    ''' if either is Nothing.
    ''' </summary>
    Private Sub InicializeUDP()
        _UDP.FinalizeConexoesUDP()
        _UDP.InicieUdp(_ConfiguracaoMultiLinhas.PortaUDP, _ConfiguracaoGravacao.Grava24h())
        _UDP.ObtenhaBuffersUDP()
    End Sub
    ''' <summary>
    ''' Start-up order matters: the protocol base, the configurations and the enabled channels must
    ''' be loaded before UDP starts, because the frame handlers read them. The previous XML list is
    ''' reloaded before any frame arrives.
    ''' </summary>
    Public Sub InicieGravacaoMultiLinhas()
        ultimocodigoProtocolo = UtilProtocolo.obtemUltimoCodigo()
        Try
            UtilLogSistema.GereLog("Iniciando Software de Gravação Lansaro Multilinhas.", ProdutosLansaro.TalreNo)
            _ConfiguracaoGravacao = ObtenhaConfiguracoesGravacao()
            _ConfiguracaoMultiLinhas = ObtenhaConfiguracaoMultiLinhas()
            _ConfigCanalGravacao = ObtenhaConfiguracaoCanalGravacao()
            CarregueDicionarioDeCanaisHabilitados()
            GereOcorrenciaInicializacaoSoftwareGravacao()
            RegistreXmlSoftwareIniciado()
            UtilLogSistema.GereLog("Configurações Carregadas", ProdutosLansaro.TalreNo)
            ' Without recording configuration no frames are received. The multiline configuration
            ' alone is not checked here, and a missing one surfaces as an exception from
            ' InicializeUDP.
            If Not _ConfiguracaoGravacao Is Nothing Then
                InicializeUDP()
                _IniciouUDP = True
            Else
                UtilLogSistema.GereLog("As configurações de gravação não foram efetuadas", ProdutosLansaro.TalreNo)
            End If
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
            ' If an exception broke start-up before UDP was running, one more attempt is made to
            ' listen. A second failure is only logged.
            If Not _IniciouUDP Then
                Try
                    InicializeUDP()
                Catch exUDP As Exception
                    Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(exUDP)
                End Try
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether a stop actually ends the call. A call that started recording always ends,
    ''' unless the system is in 24h mode. In that mode, only connection loss or a day change ends
    ''' it, so a plain stop frame on today's call returns False and recording continues. A call that
    ''' never started recording, such as caller ID only, ends only once it is at least 30 seconds
    ''' old.
    ''' </summary>
    Private Function FinalizaChamadaRecebida(ByVal Chamada As Ligacao, ByVal ehPercaCon As Boolean) As Boolean
        If Chamada.IniciouGravacao Then
            If _ConfiguracaoGravacao.Grava24h Then
                If ehPercaCon Then
                    Return True
                Else
                    Return Estourou24Horas(Chamada.DataDeInicioLigacao)
                End If
            Else
                Return True
            End If
        End If
        Return DateDiff(DateInterval.Second, Chamada.DataDeInicioLigacao, Now) >= 30
    End Function
#End Region
#Region "Finalizar Gravação"
    ''' <summary>
    ''' Param is an Object array built by TrateStop or VerifiqueSeEhBinaDeOutraLigacao: the call,
    ''' the stop buffer, then the connection-loss, cable-disconnect and maximum-duration flags. The
    ''' sixth slot is not read.
    ''' </summary>
    Private Sub FinalizeGravacao(ByVal Param As Object)
        Try

            Dim ehPercaDeConexao As Boolean
            Dim ehDesconexaoCaboTelefone As Boolean
            Dim ehEstouroTempoMaximo As Boolean
            Dim Ligacao As Ligacao = Param(0)
            Dim Canal As Integer = Ligacao.NumeroDoCanal
            Dim Buffer As Byte() = Param(1)
            ehPercaDeConexao = Param(2)
            ehDesconexaoCaboTelefone = Param(3)
            ehEstouroTempoMaximo = Param(4)
            If Ligacao IsNot Nothing Then
                ' The occurrence is set first so that the saved call and XML carry it. The call is
                ' removed from the dictionary early so that the next audio frame on this channel
                ' opens a new call. Pending audio is flushed before the WAV is closed, or the last
                ' partial chunk would be lost. End time and serial are set before the database
                ' save.
                ColoqueOcorrenciaGravacao(Ligacao, ehPercaDeConexao, ehDesconexaoCaboTelefone, ehEstouroTempoMaximo)
                RemovaLigacaoDoDicionarioDeLigacoes(Canal)
                RemovaTimerBinaIntegracao(Canal)
                EnvieBuffersQueNaoForamEnviadosFinalizacao(Ligacao)
                AtualizeDataEHoraFimLigacao(Ligacao, Buffer, Canal)
                FinalizaArquivoWav(Ligacao)
                AtualizaSupervisoresIntegracao(Ligacao)
                AtualizexmlLigacaoEmAndamento(Ligacao)
                GraveNoBancoDeDados(Ligacao)
                GereLogPercaConexao(ehPercaDeConexao, Ligacao)
            Else
                AtualizexmlLigacaoEmAndamento(Ligacao)
            End If

        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Picks one occurrence by priority: connection loss, then cable disconnect, then maximum
    ''' duration, otherwise Sucesso.
    ''' </summary>
    Private Sub ColoqueOcorrenciaGravacao(ByRef LigacaoEmCurso As Ligacao, ByVal ehPercaDeConexao As Boolean, ByVal ehDesconexaoCaboTelefone As Boolean, ByVal ehEstouroTempoMaximo As Boolean)
        Try
            If ehPercaDeConexao Then
                LigacaoEmCurso.CodigoOcorrenciaDuranteGravacao = Lansaro_Componentes.Enumeradores.OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware
            Else
                If ehDesconexaoCaboTelefone Then
                    LigacaoEmCurso.CodigoOcorrenciaDuranteGravacao = Enumeradores.OcorrenciasDoSistema.Linha_Desconectada
                Else
                    If ehEstouroTempoMaximo Then
                        LigacaoEmCurso.CodigoOcorrenciaDuranteGravacao = Enumeradores.OcorrenciasDoSistema.Gravacao_Interrompida_Pela_Duracao_Maxima_Da_Gravacao
                    Else
                        LigacaoEmCurso.CodigoOcorrenciaDuranteGravacao = Enumeradores.OcorrenciasDoSistema.Sucesso
                    End If
                End If
            End If
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    Private Sub RemovaLigacaoDoDicionarioDeLigacoes(ByVal Canal As Integer)
        Try
            If _DicDeLigacoes IsNot Nothing AndAlso _DicDeLigacoes.ContainsKey(Canal) Then
                _DicDeLigacoes.Remove(Canal)
            End If
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    Private Sub EnvieBuffersQueNaoForamEnviadosFinalizacao(ByVal LigacaoEmCurso As Ligacao)
        Try
            If LigacaoEmCurso Is Nothing Then
                Return
            End If
            VerifiqueBuffersQueAindaNaoForamEnviados(LigacaoEmCurso)
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    Private Sub AtualizeDataEHoraFimLigacao(ByRef Ligacao As Ligacao, ByVal Buffer As Byte(), ByVal Canal As Integer)
        Try
            AtualizeLigacaoStop(Ligacao, Canal, Buffer)
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The first argument is passed as False. The second tells the Ligacao whether the call lasted
    ''' longer than the configured minimum, measured now at finalization.
    ''' </summary>
    Private Sub FinalizaArquivoWav(ByVal Ligacao As Ligacao)
        Try
            Ligacao.FinalizeArquivoWav(False, LigacaoRespeitouTempoMinimoDeLigacao(Ligacao.DataDeInicioLigacao), _ConfiguracaoMultiLinhas)
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    ''' <summary>
    ''' For a call under 20 seconds old whose type is not 2, the caller ID is sent before the
    ''' finished message. The finished message is always sent with the audio folder joined to the
    ''' call's file name.
    ''' </summary>
    Private Sub AtualizaSupervisoresIntegracao(ByVal LigacaoEmCurso As Ligacao)
        Try
            If DateDiff(DateInterval.Second, LigacaoEmCurso.DataDeInicioLigacao, Now) < 20 Then
                If LigacaoEmCurso.TipoLigacao <> 2 Then
                    Dim StrBina As String = UtilBina.ObtenhaBinaMultiLinhas(LigacaoEmCurso.ListaDeBinas, LigacaoEmCurso.TipoLigacao)
                    ObtenhaServicoDeIntegracao().EnvieMsgBinaRecebida(LigacaoEmCurso.NumeroDoCanal, StrBina)
                End If
            End If
            ObtenhaServicoDeIntegracao().EnvieMsgchamadaFinalizada(LigacaoEmCurso.NumeroDoCanal, System.IO.Path.Combine(_ConfiguracaoGravacao.CaminhoArquivoDeAudio, LigacaoEmCurso.NomeDoArquivo))
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    Private Sub AtualizexmlLigacaoEmAndamento(ByVal Lig As Ligacao)
        Try
            AtualizexmlLigacaoEmAndamento(Lig, True, False)

        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    ''' <summary>
    ''' File names containing ".rec" are never saved to the database. Other names are saved only
    ''' when the call exceeded the minimum duration, checked against the current time.
    ''' </summary>
    Private Sub GraveNoBancoDeDados(ByVal LigacaoEmCurso As Ligacao)
        Try
            If LigacaoEmCurso.NomeDoArquivo.Contains(".rec") = False Then
                If LigacaoRespeitouTempoMinimoDeLigacao(LigacaoEmCurso.DataDeInicioLigacao) Then
                    ObtenhaServicoDeLigacao().CadastreLigacao(0, LigacaoEmCurso, String.Empty)
                End If
            End If
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    Private Sub GereLogPercaConexao(ByVal ehPercaDeConexao As Boolean, ByVal Ligacao As Ligacao)
        If ehPercaDeConexao Then
            UtilLogSistema.GereLog("Perca de Conexão com o Hardware, Arquivo que estava sendo gravado: " & Ligacao.NomeDoArquivo, ProdutosLansaro.TalreNo)
        End If
    End Sub
#End Region
#Region "Tratar perca de conexão Hardware"
    ''' <summary>
    ''' Raised by the UDP server. On disconnect, this handler closes the calls of that serial and
    ''' sends the integration error and notification. In both states it clears conflict data (which
    ''' acts only on disconnect), stores the connection state and records a connected or interrupted
    ''' occurrence. A Nothing argument only gives RegistraXml a chance to write.
    ''' </summary>
    Public Sub VerifiqueConexaoHardware(ByVal Hardware As ConexaoDeHardware) Handles _UDP.VerifiqueConexaoHardware
        Try
            If Hardware IsNot Nothing Then
                If Not Hardware.EstaConectado Then

                    FinalizeLigacoesPercaDeConexao(Hardware)
                    ObtenhaServicoDeIntegracao().EnvieMsgErro()
                    ObtenhaServicoDeNotificacao.NotifiquePercaConexaoHardware(ProdutosLansaro.TalreNo, Hardware.SerialHardware)
                End If
                FinalizeDicionariosDeLinhasEmConflito(Hardware)
                ObtenhaServicoConexaoHardware().GraveConexaoHardware(Hardware)
                ObtenhaServicoOcorrencia.RegistreOcorrencia(New Ocorrencia(ObtenhaTipoOcorrencia(Hardware), ProdutosLansaro.TalreNo, Hardware.SerialHardware, Now, Now, 0))
            Else
                RegistraXml()
            End If
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The one-byte buffer makes TrateStop skip stop-frame parsing, because that parsing needs more
    ''' than one byte. Every channel of the serial gets the connection-loss occurrence, whether or
    ''' not it had a call. Channels never seen in a stop frame from this serial are not affected.
    ''' </summary>
    Private Sub FinalizeLigacoesPercaDeConexao(ByVal Hardware As ConexaoDeHardware)
        Dim Buffer As Byte() = New Byte(0) {}
        Dim listCanais As List(Of Integer) = New List(Of Integer)()
        If _DicDeCanalPorSerial.ContainsKey(Hardware.SerialHardware) Then
            listCanais = _DicDeCanalPorSerial(Hardware.SerialHardware)
            For Each Canal As Integer In listCanais
                If _DicDeLigacoes.ContainsKey(Canal) Then

                    TrateStop(Buffer, _DicDeLigacoes(Canal).NumeroDoCanal, True, False)
                End If
                AdicioneOcorrenciaAoDicionario(Canal, OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Linear search that returns the first serial, in dictionary order, whose list holds the
    ''' channel. It returns an empty string when no stop frame has reported the channel yet.
    ''' </summary>
    Private Function ObtenhaSerialHardwareDicDeCanaisPorSerial(ByVal Canal As Integer) As String
        For Each Sr As String In _DicDeCanalPorSerial.Keys
            For Each cnl As Integer In _DicDeCanalPorSerial(Sr)
                If cnl = Canal Then
                    Return Sr
                End If
            Next
        Next
        Return String.Empty
    End Function
#End Region
#Region "Recebendo Buffer"
    ''' <summary>
    ''' Byte 0 selects the frame type and byte 1 holds the zero-based channel, so 0 means channel 1.
    ''' Type 10 is a caller-ID digit when byte 2 is "b", the digit byte is 1 to 16 and the frame is
    ''' under 50 bytes; otherwise it is audio. Types 12 and 13 are ignored.
    ''' </summary>
    Public Sub RecebaBuffer(ByVal Buffer As Byte(), ByVal Qtde As Integer, ByVal EndIp As String) Handles _UDP.RecebaBuffer
        Try
            Dim Canal As Integer = Buffer(1) + 1
            Select Case Buffer(0)
                Case 10
                    If Buffer(2) = Asc("b") Then
                        If Buffer(3) > 0 And Buffer(3) <= 16 And Qtde < 50 Then
                            TrateBina(Buffer, Canal)
                        End If
                    Else
                        TrateAudio(Canal, Buffer, Qtde, EndIp)
                    End If
                Case 11
                    ' A type-11 frame matching these three bytes goes to TrateCanalComTensaoBaixa.
                    ' If the channel is already marked Linha_Desconectada, or less than 20 seconds
                    ' have passed since the last notification, the frame does nothing at all and
                    ' is not treated as a stop.
                    If Buffer(2) = 1 AndAlso Buffer(3) >= 3 AndAlso Buffer(21) = 5 Then
                        If ObtenhaOcorrenciaDoDicionario(Canal) <> OcorrenciasDoSistema.Linha_Desconectada AndAlso DateDiff(DateInterval.Second, _UltimaNotificacao, Now()) > 20 Then
                            TrateCanalComTensaoBaixa(Canal, Buffer)
                        End If
                    Else
                        TrateStop(Buffer, Canal)
                    End If
                Case 12, 13
                Case 14
                    ' And, not AndAlso, so both conditions are evaluated. _UltimaNotificacao is
                    ' refreshed here even when TrateCanalComTensaoBaixa skipped because a
                    ' notification was already being sent.
                    If Not (ObtenhaOcorrenciaDoDicionario(Canal) = OcorrenciasDoSistema.Linha_Desconectada) And DateDiff(DateInterval.Second, _UltimaNotificacao, Now()) > 20 Then
                        TrateCanalComTensaoBaixa(Canal, Buffer)
                        _UltimaNotificacao = Now()
                    End If
            End Select
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the frame's audio without its two header bytes. For example, 100 stored bytes plus a
    ''' 322-byte frame gives QtdeSemOv 320. The array grows to an upper bound of 419 (length 420),
    ''' and the new bytes are copied starting at offset 100.
    ''' </summary>
    Private Sub AtualizeBuffersNaoEnviados(ByVal Canal As Integer, ByVal BufferAtual As Byte(), ByVal Qtde As Integer)
        If Not _DicDeBuffersNaoEnviados.ContainsKey(Canal) Then
            _DicDeBuffersNaoEnviados.Add(Canal, ObtenhaBufferSemOverHead(BufferAtual, Qtde))
        Else
            Dim BuffComUds As Byte() = _DicDeBuffersNaoEnviados(Canal)
            Dim BuffSemUds As Byte() = ObtenhaBufferSemOverHead(BufferAtual, Qtde)
            Dim QtdeSemOv As Integer = Qtde - 2
            ReDim Preserve BuffComUds(BuffComUds.Length + (QtdeSemOv - 1))
            Buffer.BlockCopy(BuffSemUds, 0, BuffComUds, BuffComUds.Length - QtdeSemOv, QtdeSemOv)
            _DicDeBuffersNaoEnviados(Canal) = BuffComUds

        End If
    End Sub
    ''' <summary>
    ''' Writes whatever is still below the threshold straight into the WAV so the end of the call is
    ''' kept. It removes the entry so the channel's next call starts with an empty buffer.
    ''' </summary>
    Private Sub VerifiqueBuffersQueAindaNaoForamEnviados(ByVal LigacaoEmCurso As Ligacao)
        If LigacaoEmCurso Is Nothing Then Return
        If _DicDeBuffersNaoEnviados IsNot Nothing AndAlso _DicDeBuffersNaoEnviados.ContainsKey(LigacaoEmCurso.NumeroDoCanal) Then
            LigacaoEmCurso.EscrevaBufferArquivoWav(_DicDeBuffersNaoEnviados(LigacaoEmCurso.NumeroDoCanal), _DicDeBuffersNaoEnviados(LigacaoEmCurso.NumeroDoCanal).Length)
            _DicDeBuffersNaoEnviados.Remove(LigacaoEmCurso.NumeroDoCanal)
        End If
    End Sub
    ''' <summary>
    ''' Audio is dropped for channels in conflict or disabled. The first frame without a call
    ''' creates a type-4 call, marks it started, opens its WAV and buffers the frame. Later frames
    ''' may reclassify the caller ID, fix the start time, buffer and write, and enforce duration
    ''' limits. Both paths clear the line-down and connection-loss occurrences, since audio shows
    ''' the line is alive. RegistraXml runs even for dropped frames.
    ''' </summary>
    Private Sub TrateAudio(ByVal Canal As Integer, ByVal Buffer As Byte(), ByVal Quantidade As Integer, ByVal EndIp As String)
        Dim Serial As String = String.Empty
        If Not CanalEstaEmConflito(Canal) AndAlso CanalEstaHabilitado(Canal) Then
            If Not _DicDeLigacoes.ContainsKey(Canal) Then
                Serial = ObtenhaSerialHardwareDicDeCanaisPorSerial(Canal)
                CrieNovaLigacao(Canal, Serial)
                AtualizeLigacaoIniciada(Canal)
                InicieArquivoWav(Canal)
                AtualizeBuffersNaoEnviados(Canal, Buffer, Quantidade)
                AtualizeChamadaEmCursoXmlSupervisor(Canal)
                AtualizeChamadaEmCursoUDPIntegracao(Canal)
                AtualizexmlLigacaoEmAndamento(_DicDeLigacoes(Canal), False, False)
                RemovaOcorrenciaDoDicionario(Canal, Enumeradores.OcorrenciasDoSistema.Linha_Desconectada)
                RemovaOcorrenciaDoDicionario(Canal, Enumeradores.OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware)
            Else
                ValideBinaRecebida(Canal)
                AtualizeDataInicioFimChamadaRecebida(Canal)
                AtualizeBuffersNaoEnviados(Canal, Buffer, Quantidade)
                ' Must follow AtualizeBuffersNaoEnviados so the current frame is in the buffer. If
                ' a limit ends the call here, FinalizeGravacao flushes that buffer into the
                ' closing file, and the next frame opens a new call, splitting the recording into
                ' files.
                EscreveuBufferOuFinalizeLigacaoTempoMaximoOu24H(Canal)
                AtualizexmlLigacaoEmAndamento(_DicDeLigacoes(Canal), False, False)
                ' Runs after the XML update above, which guarantees a _DicLigacoesEmAndamento
                ' entry for this channel that AdicioneProtocolo writes into.
                AdicioneProtocolo(Canal)
                RemovaOcorrenciaDoDicionario(Canal, Enumeradores.OcorrenciasDoSistema.Linha_Desconectada)
                RemovaOcorrenciaDoDicionario(Canal, Enumeradores.OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware)
            End If
        End If
        RegistraXml()
    End Sub
    ''' <summary>
    ''' Without 24h mode, the call ends when it reaches the maximum duration in minutes, with the
    ''' maximum-duration flag set. In 24h mode, it ends on the first frame after the calendar day
    ''' changes, with the flag clear so the occurrence is Sucesso.
    ''' </summary>
    Private Sub EscreveuBufferOuFinalizeLigacaoTempoMaximoOu24H(ByVal Canal As Integer)
        If Not _DicDeLigacoes.ContainsKey(Canal) Then
            Exit Sub
        End If
        Dim LigacaoEmCurso As Ligacao = _DicDeLigacoes(Canal)
        If Not _ConfiguracaoGravacao.Grava24h Then
            If LigacaoEstourouTempoMaximoDeLigacao(LigacaoEmCurso.DataDeInicioLigacao) Then
                FinalizeLigacaoPorEstouroTempoMaximoOu24Horas(True, LigacaoEmCurso.NumeroDoCanal)
            Else
                EscrevaBufferArquivoWav(Canal)
            End If
        Else
            If Estourou24Horas(LigacaoEmCurso.DataDeInicioLigacao) Then
                FinalizeLigacaoPorEstouroTempoMaximoOu24Horas(False, LigacaoEmCurso.NumeroDoCanal)
            Else
                EscrevaBufferArquivoWav(LigacaoEmCurso.NumeroDoCanal)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes only once the accumulated bytes reach 40000. The same bytes go to any real-time
    ''' listeners, and then the entry is removed so accumulation restarts. Assumes a buffer entry
    ''' exists for the channel, which TrateAudio ensures by buffering first.
    ''' </summary>
    Private Sub EscrevaBufferArquivoWav(ByVal Canal As Integer)
        If _DicDeLigacoes.ContainsKey(Canal) Then
            Dim LigacaoEmCurso As Ligacao = _DicDeLigacoes(Canal)
            If _DicDeBuffersNaoEnviados(Canal).Length >= QUANTIDADE_BYTES_ACUMULADOS Then
                LigacaoEmCurso.EscrevaBufferArquivoWav(_DicDeBuffersNaoEnviados(Canal), _DicDeBuffersNaoEnviados(Canal).Length)
                VerifiqueEscutaEmTempoReal(Canal, _DicDeBuffersNaoEnviados(Canal), _DicDeBuffersNaoEnviados(Canal).Length)
                _DicDeBuffersNaoEnviados.Remove(Canal)
                _DicDeLigacoes(Canal) = LigacaoEmCurso
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns a copy without the first two header bytes. For example, Quantidade 322 becomes an
    ''' upper bound of 319, giving a 320-byte array filled from source index 2 onward.
    ''' </summary>
    Private Function ObtenhaBufferSemOverHead(ByVal Buff() As Byte, ByVal Quantidade As Integer) As Byte()
        Quantidade -= 2
        Quantidade -= 1
        Dim Buffer() As Byte
        ReDim Preserve Buffer(Quantidade)

        System.Buffer.BlockCopy(Buff, 2, Buffer, 0, Quantidade + 1)
        Return Buffer
    End Function

#End Region
#Region "Tratamento da Bina"
    ''' <summary>
    ''' A stale call that has digits but no audio after 10 seconds is closed first, so the digit
    ''' starts a fresh call. Digits are ignored once a recording call is 20 seconds old. A new call
    ''' from a digit gets type 2 and opens its WAV at once. A digit on an existing call restarts
    ''' that call's integration timer.
    ''' </summary>
    Private Sub TrateBina(ByVal Buffer As Byte(), ByVal Canal As Integer)
        Dim BinaStr As String = ""
        VerifiqueSeEhBinaDeOutraLigacao(Canal)

        If RejeitaBina(Canal) Then
            Exit Sub
        End If
        If Not _DicDeLigacoes.ContainsKey(Canal) Then
            _DicDeLigacoes.Add(Canal, New Ligacao(0, String.Empty, Canal, 2, String.Empty, New List(Of Contato), String.Empty, String.Empty, 2, Now(), System.DateTime.MinValue, Now(), Date.Now, 0, False, False, String.Empty, 0, String.Empty, String.Empty))
            _DicDeLigacoes(Canal).InicieArquivoWav(UtilDiretorio.ObtenhaDiretorioDoDia(_ConfiguracaoGravacao.CaminhoArquivoDeAudio), Enumeradores.ProdutosLansaro.TalreNo)
            With _DicDeLigacoes(Canal)
                ' Assigning a Byte to a String yields its decimal text, for example 7 becomes "7".
                BinaStr = Buffer(3)
                .AdicioneBina(New BinaMultiLinha(BinaStr, Buffer(4), Now()))
                AtualizeDicionarioDeLigacoes(Canal, _DicDeLigacoes(Canal))
                AtualizexmlLigacaoEmAndamento(_DicDeLigacoes(Canal), False, True)
            End With
        Else
            With _DicDeLigacoes(Canal)
                BinaStr = Buffer(3)
                .AdicioneBina(New BinaMultiLinha(BinaStr, Buffer(4), Now()))
                AtualizeDicionarioDeLigacoes(Canal, _DicDeLigacoes(Canal))
                AtualizeDicionarioTimerBinaIntegracao(Canal)
                AtualizexmlLigacaoEmAndamento(_DicDeLigacoes(Canal), False, True)
            End With
        End If
    End Sub
    ''' <summary>
    ''' A type-2 call that has not started recording becomes type 1 if audio arrives within 500 ms
    ''' of the last digit. For example, a digit at 10:00:00.200 and audio at 10:00:00.600 gives 400
    ''' ms, so the type changes. Because type 1 is not 2 or 3, the start time is then not reset by
    ''' AtualizeDataInicioFimChamadaRecebida. The millisecond count is converted to Integer and
    ''' rounded.
    ''' </summary>
    Private Sub ValideBinaRecebida(ByVal Canal As Integer)
        If _DicDeLigacoes.ContainsKey(Canal) Then
            Dim Ligacao As Ligacao = _DicDeLigacoes(Canal)

            If Ligacao.TipoLigacao = 2 AndAlso Ligacao.IniciouGravacao = False AndAlso Ligacao.ListaDeBinas.Count > 0 Then
                Dim Bina As BinaMultiLinha = Ligacao.ListaDeBinas(Ligacao.ListaDeBinas.Count - 1)
                Dim QtdeMilisAtual As Integer = Now().Subtract(Bina.DataDaBina).TotalMilliseconds
                If QtdeMilisAtual <= 500 Then
                    Ligacao.TipoLigacao = 1
                    _DicDeLigacoes(Canal) = Ligacao
                End If
            End If


            If Ligacao.TipoLigacao = 4 AndAlso Ligacao.IniciouGravacao = False AndAlso Ligacao.ListaDeBinas.Count > 0 Then
                Dim Bina As BinaMultiLinha = Ligacao.ListaDeBinas(Ligacao.ListaDeBinas.Count - 1)
                Dim QtdeMilisAtual As Integer = Now().Subtract(Bina.DataDaBina).TotalMilliseconds
                If QtdeMilisAtual <= 500 Then
                    Ligacao.TipoLigacao = 1
                    _DicDeLigacoes(Canal) = Ligacao
                End If
            End If

            ' A recording type-4 call with digits and TempoDecorrido above 5 is reclassified by
            ' UtilBina.ObtenhaTipoDaChamadaMultilinhas. This is checked on every audio frame.
            If Ligacao.TipoLigacao = 4 AndAlso Ligacao.IniciouGravacao _
                AndAlso Ligacao.ListaDeBinas.Count > 0 AndAlso Ligacao.TempoDecorrido > 5 Then
                Ligacao.TipoLigacao = UtilBina.ObtenhaTipoDaChamadaMultilinhas(Ligacao.TipoLigacao, "0", True, False)
            End If
        End If
    End Sub
    Private Sub RemovaTimerBinaIntegracao(ByVal Canal As Integer)
        If _DicTimerBinaIntegracao.ContainsKey(Canal) Then
            _DicTimerBinaIntegracao.Remove(Canal)
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the channel has a call that has started recording and began at least
    ''' 20 seconds ago. For example, a call started 25 seconds ago rejects the digit; one started 15
    ''' seconds ago accepts it.
    ''' </summary>
    Private Function RejeitaBina(ByVal Canal As Integer) As Boolean
        If Not _DicDeLigacoes.ContainsKey(Canal) Then
            Return False
        End If
        Dim Ligacao As Ligacao = _DicDeLigacoes(Canal)
        If Ligacao Is Nothing Then
            Return False
        End If
        If Not Ligacao.IniciouGravacao Then
            Return False
        Else
            If DateDiff(DateInterval.Second, Ligacao.DataDeInicioLigacao, Now) < 20 Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' A call created by audio gets type 4 and whatever serial the channel is known under, which is
    ''' empty before any stop frame has named it.
    ''' </summary>
    Private Sub CrieNovaLigacao(ByVal Canal As Integer, ByVal Serial As String)
        _DicDeLigacoes.Add(Canal, New Ligacao(String.Empty, String.Empty, Canal, 4, String.Empty, New List(Of Contato), String.Empty, Serial, 2, Now(), System.DateTime.MinValue, Now(), System.DateTime.MinValue, 0, False, False, String.Empty, 0, String.Empty, String.Empty))
    End Sub
#End Region
#Region "Stop"
    Private Sub FinalizeLigacaoPorEstouroTempoMaximoOu24Horas(ByVal ehEstouroTempoMaximo As Boolean, ByVal Canal As Integer)
        Dim Buffer As Byte() = New Byte(0) {}
        TrateStop(Buffer, Canal, False, False, ehEstouroTempoMaximo)
    End Sub
    ''' <summary>
    ''' A buffer longer than one byte is a real stop frame. Its serial is read, the channel is
    ''' registered under that serial and conflicts are recomputed. Callers that raise a stop
    ''' themselves pass a zero- or one-byte buffer to skip this. The call is finalized only if
    ''' FinalizaChamadaRecebida agrees. RegistraXml runs in every case.
    ''' </summary>
    Private Sub TrateStop(ByVal Buffer As Byte(), ByVal Canal As Integer, Optional ByVal ehPercaDeConexao As Boolean = False, Optional ByVal ehDesconexaoCaboTelefone As Boolean = False, Optional ByVal ehEstouroTempoMaximo As Boolean = False)
        Try
            Dim LigacaoEmCurso As Ligacao = Nothing
            Dim Serial As String

            If Buffer.Length > 1 Then 'Tela de stop
                Serial = UtilBuffer.ObtenhaSerialBufferDeStop(Buffer)
                AdicioneCanaisEmConflito(Serial, Canal)
                VerifiqueChoqueDeCanais(Serial, Canal)
            End If
            If (_DicDeLigacoes.ContainsKey(Canal)) Then
                LigacaoEmCurso = _DicDeLigacoes(Canal)
                If (FinalizaChamadaRecebida(LigacaoEmCurso, ehPercaDeConexao)) Then
                    FinalizeGravacao(New Object() {LigacaoEmCurso, Buffer, ehPercaDeConexao, ehDesconexaoCaboTelefone, ehEstouroTempoMaximo, Nothing})
                End If
            End If
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        Finally
            RegistraXml()
        End Try
    End Sub
    ''' <summary>
    ''' Runs on every audio frame and keeps IniciouGravacao True. For types 2 and 3, the first audio
    ''' frame resets the start and end dates to now, once only, so durations count from audio rather
    ''' than from the caller-ID digits.
    ''' </summary>
    Private Sub AtualizeDataInicioFimChamadaRecebida(ByVal Canal As Integer)

        If _DicDeLigacoes.ContainsKey(Canal) Then
            _DicDeLigacoes(Canal).IniciouGravacao = True
            If _DicDeLigacoes(Canal).AtualizouDataInicioChamadaRecebida = False Then
                If _DicDeLigacoes(Canal).TipoLigacao = 2 OrElse _DicDeLigacoes(Canal).TipoLigacao = 3 Then
                    _DicDeLigacoes(Canal).DataDeInicioLigacao = Now()
                    _DicDeLigacoes(Canal).DataDeFimDaLigacao = Now()
                    _DicDeLigacoes(Canal).AtualizouDataInicioChamadaRecebida = True
                End If
            End If
        End If


    End Sub
    Private Sub AtualizeChamadaEmCursoUDPIntegracao(ByVal Canal As Integer)
        If _DicDeLigacoes.ContainsKey(Canal) Then
            ObtenhaServicoDeIntegracao.EnvieMsgGravacaoIniciada(Canal)
        End If
    End Sub
    ''' <summary>
    ''' Drops a channel's integration timer when the call it holds has a different file name,
    ''' compared case-insensitively, than the channel's current call.
    ''' </summary>
    Private Sub VerificaSeRemovaLigDicBinaIntegracao(ByVal Canal As Integer)
        If (_DicTimerBinaIntegracao.ContainsKey(Canal) AndAlso _DicDeLigacoes.ContainsKey(Canal)) Then
            Dim Lig As Ligacao = _DicDeLigacoes(Canal)
            Dim LigTimer As Ligacao = _DicTimerBinaIntegracao(Canal).Ligacao
            If Lig IsNot Nothing AndAlso LigTimer IsNot Nothing AndAlso Not String.Equals(Lig.NomeDoArquivo, LigTimer.NomeDoArquivo, StringComparison.CurrentCultureIgnoreCase) Then
                _DicTimerBinaIntegracao.Remove(Canal)
            End If

        End If
    End Sub
    Private Sub AtualizeLigacaoIniciada(ByVal Canal As Integer)
        If _DicDeLigacoes.ContainsKey(Canal) Then
            _DicDeLigacoes(Canal).IniciouGravacao = True
        End If
    End Sub
    ''' <summary>
    ''' Compares the dates as yyyyMMdd integers, so only the calendar day matters. A call begun at
    ''' 23:59 and checked at 00:01 the next day is over the limit. Always False outside 24h mode.
    ''' </summary>
    Private Function Estourou24Horas(ByVal DataInicio As Date) As Boolean
        If _ConfiguracaoGravacao.Grava24h Then
            Return CInt(DataInicio.ToString("yyyyMMdd")) < CInt(Now.ToString("yyyyMMdd"))
        End If
        Return False
    End Function
    ''' <summary>
    ''' The minimum is in seconds and must be strictly exceeded. With a minimum of 5, a call whose
    ''' DateDiff count is 5 fails and one at 6 passes. Missing configuration or a minimum of zero
    ''' always passes.
    ''' </summary>
    Private Function LigacaoRespeitouTempoMinimoDeLigacao(ByVal InicioDaLigacao As Date) As Boolean
        Dim Tempo As Integer = 0
        If Not _ConfiguracaoGravacao Is Nothing Then
            If _ConfiguracaoGravacao.TempoDuracaoMinimaGravacao > 0 Then
                Tempo = DateDiff(DateInterval.Second, InicioDaLigacao, Now())
                Return Tempo > _ConfiguracaoGravacao.TempoDuracaoMinimaGravacao
            Else
                Return True
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' The maximum is in minutes, reached at equality, and zero means no limit. DateDiff counts
    ''' minute boundaries crossed, so with a limit of 1, a call started at 10:00:59 reaches it at
    ''' 10:01:00.
    ''' </summary>
    Private Function LigacaoEstourouTempoMaximoDeLigacao(ByVal InicioDaLigacao As Date) As Boolean
        Dim Tempo As Integer = 0

        If Not _ConfiguracaoGravacao Is Nothing Then
            If _ConfiguracaoGravacao.TempoDuracaoMaximaGravacao > 0 Then
                Tempo = DateDiff(DateInterval.Minute, InicioDaLigacao, Now())
                Return Tempo >= _ConfiguracaoGravacao.TempoDuracaoMaximaGravacao
            Else
                Return False
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' The serial comes from a real stop frame when one is given, and any serial longer than 10
    ''' characters is stored as "0". Otherwise it is looked up in _DicDeCanalPorSerial. Exit For
    ''' leaves only the inner loop, so when several serials list the channel, the last one in
    ''' enumeration order is kept.
    ''' </summary>
    Private Sub AtualizeLigacaoStop(ByRef LigacaoEmCurso As Ligacao, ByVal Canal As Integer, ByVal Buffer As Byte())
        LigacaoEmCurso.DataDeFimDaLigacao = Now()
        LigacaoEmCurso.HoraDeFimDaLigacao = Now()
        If Buffer.Length > 1 Then
            LigacaoEmCurso.SerialDoHardware = UtilBuffer.ObtenhaSerialBufferDeStop(Buffer)
            If LigacaoEmCurso.SerialDoHardware.Length > 10 Then
                LigacaoEmCurso.SerialDoHardware = "0"
            End If
        Else
            For Each ChvSr As String In _DicDeCanalPorSerial.Keys
                For Each cnl As Integer In _DicDeCanalPorSerial(ChvSr)
                    If cnl = Canal Then
                        LigacaoEmCurso.SerialDoHardware = ChvSr
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub
#End Region
#Region "Arquivos *.WAV"
    ''' <summary>
    ''' The file is opened inside the day's folder under the configured audio path, so this needs
    ''' _ConfiguracaoGravacao loaded.
    ''' </summary>
    Private Sub InicieArquivoWav(ByVal Canal As Integer)
        If _DicDeLigacoes.ContainsKey(Canal) Then
            Dim LigacaoEmCurso As Ligacao = _DicDeLigacoes(Canal)
            LigacaoEmCurso.InicieArquivoWav(UtilDiretorio.ObtenhaDiretorioDoDia(_ConfiguracaoGravacao.CaminhoArquivoDeAudio), Enumeradores.ProdutosLansaro.TalreNo)
            _DicDeLigacoes(Canal) = LigacaoEmCurso
        End If
    End Sub
    ''' <summary>
    ''' Every real-time listening request for this channel receives its own copy of the chunk, sent
    ''' to the requester's IP and port.
    ''' </summary>
    Private Sub VerifiqueEscutaEmTempoReal(ByVal Canal As Integer, ByVal BufferSujo As Byte(), ByVal Qtde As Integer)
        Dim Solics As List(Of EscutaTempoReal) = ObtenhaServicoEscutaTempoReal.ObtenhaSolicitacoesDeEscutaEmTempoReal
        For Each Sl As EscutaTempoReal In Solics
            If Sl.Canal = Canal Then
                ObtenhaUDPEscutaEmTempoReal().EnvieBufferPCM(Sl.IPSolicitante, Sl.Porta, BufferSujo, Qtde)
            End If
        Next
    End Sub
#End Region
#Region "Atualizar XML Supervisor"
    Private Sub AtualizeChamadaEmCursoXmlSupervisor(ByVal Canal As Integer)
        If _DicDeLigacoes.ContainsKey(Canal) Then
            AtualizexmlLigacaoEmAndamento(_DicDeLigacoes(Canal), False, False)
        End If

    End Sub
    ''' <summary>
    ''' Timer handler. It stops the timer, requests one XML write for the next RegistraXml call,
    ''' then restarts the timer. If anything fails, the timer is rebuilt.
    ''' </summary>
    Private Sub AtualizeXmlSupervisor()
        Try
            FinalizaTimerAtualizeXml()
            _AtualizeXmlLigEmAndamento = True
            InicieTimerAtualizeXml()


        Catch ex As Exception
            ConfigureTimerAtualizeXml()
        End Try
    End Sub
    ''' <summary>
    ''' Writes only when the timer has requested it and no write is running. The request flag is
    ''' cleared before writing, so at most one write happens per tick. After an exception, the busy
    ''' flag is released, but the next write still waits for the next tick.
    ''' </summary>
    Private Sub RegistraXml()
        Try
            If _AtualizeXmlLigEmAndamento = True And _AtualizandoXmlLigEmAndamento = False Then
                _AtualizandoXmlLigEmAndamento = True
                _AtualizeXmlLigEmAndamento = False
                UtilLigacaoEmAndamento.GereXmlListaDeLigacoes(ProdutosLansaro.TalreNo, _DicLigacoesEmAndamento, _DicionarioDeOcorrencias)
                _AtualizandoXmlLigEmAndamento = False

            End If

        Catch ex As Exception
            _AtualizandoXmlLigEmAndamento = False
        End Try
    End Sub
    ''' <summary>
    ''' When a Ligacao is given, a new snapshot is built from it and marked as in memory. Otherwise,
    ''' the given snapshot is refreshed: its serial is filled in if empty, and it gets the current
    ''' occurrence, a new record code and the current time. A Nothing snapshot without a Ligacao is
    ''' ignored.
    ''' </summary>
    Private Sub AdicioneLigacaoEmCursoAoDicionario(ByVal LigacaoEmCurso As LigacaoEmAndamento, Optional ByVal Ligacao As Ligacao = Nothing)
        If _DicLigacoesEmAndamento Is Nothing Then
            _DicLigacoesEmAndamento = New Dictionary(Of Integer, LigacaoEmAndamento)()
        End If
        If Ligacao IsNot Nothing Then
            LigacaoEmCurso = New LigacaoEmAndamento(Ligacao)
            LigacaoEmCurso.Ocorrencia = ObtenhaOcorrenciaDoDicionario(LigacaoEmCurso.NumeroDoCanal)
            LigacaoEmCurso.ChamadaEmMemoria = True
        Else
            If LigacaoEmCurso Is Nothing Then Return

            If LigacaoEmCurso.SerialDoHardWare = String.Empty Then
                LigacaoEmCurso.SerialDoHardWare = ObtenhaSerialHardwareDicDeCanaisPorSerial(LigacaoEmCurso.NumeroDoCanal)
            End If
            LigacaoEmCurso.Ocorrencia = ObtenhaOcorrenciaDoDicionario(LigacaoEmCurso.NumeroDoCanal)
            LigacaoEmCurso.Codigo = UtilLigacaoEmAndamento.ObtenhaCodigoDoRegistroDaLigacao()
            LigacaoEmCurso.DataAtualSistema = Now
        End If
        If Not _DicLigacoesEmAndamento.ContainsKey(LigacaoEmCurso.NumeroDoCanal) Then
            _DicLigacoesEmAndamento.Add(LigacaoEmCurso.NumeroDoCanal, LigacaoEmCurso)
        Else
            _DicLigacoesEmAndamento(LigacaoEmCurso.NumeroDoCanal) = LigacaoEmCurso
        End If

    End Sub
    ''' <summary>
    ''' Same two modes as AdicioneLigacaoEmCursoAoDicionario, but the snapshot is marked as neither
    ''' recording nor in memory, so the XML shows the channel as idle.
    ''' </summary>
    Private Sub FinalizeLigacaoEmCursoNoDicionario(ByVal LigacaoEmCurso As LigacaoEmAndamento, Optional ByVal Ligacao As Ligacao = Nothing)
        If _DicLigacoesEmAndamento Is Nothing Then
            _DicLigacoesEmAndamento = New Dictionary(Of Integer, LigacaoEmAndamento)()
        End If
        If Ligacao IsNot Nothing Then
            LigacaoEmCurso = New LigacaoEmAndamento(Ligacao)
            LigacaoEmCurso.Ocorrencia = ObtenhaOcorrenciaDoDicionario(LigacaoEmCurso.NumeroDoCanal)
            LigacaoEmCurso.ChamadaEmMemoria = False
            LigacaoEmCurso.EstaGravando = False
        Else
            If LigacaoEmCurso Is Nothing Then Return

            If LigacaoEmCurso.SerialDoHardWare = String.Empty Then
                LigacaoEmCurso.SerialDoHardWare = ObtenhaSerialHardwareDicDeCanaisPorSerial(LigacaoEmCurso.NumeroDoCanal)
            End If
            LigacaoEmCurso.EstaGravando = False
            LigacaoEmCurso.Ocorrencia = ObtenhaOcorrenciaDoDicionario(LigacaoEmCurso.NumeroDoCanal)
            LigacaoEmCurso.DataAtualSistema = Now
            LigacaoEmCurso.ChamadaEmMemoria = False

        End If
        If Not _DicLigacoesEmAndamento.ContainsKey(LigacaoEmCurso.NumeroDoCanal) Then
            _DicLigacoesEmAndamento.Add(LigacaoEmCurso.NumeroDoCanal, LigacaoEmCurso)
        Else
            _DicLigacoesEmAndamento(LigacaoEmCurso.NumeroDoCanal) = LigacaoEmCurso
        End If
    End Sub
    ''' <summary>
    ''' A plain update adds a live snapshot, a stop replaces it with an idle one, and a caller-ID
    ''' update adds a live snapshot and clears the line-down and connection-loss occurrences. With
    ''' both stop and caller-ID set, the idle snapshot is overwritten by a live one.
    ''' </summary>
    Private Sub AtualizexmlLigacaoEmAndamento(ByVal Ligacao As Ligacao, ByVal ehStop As Boolean, ByVal ehBina As Boolean)
        If Not ehBina Then
            If Not ehStop Then
                AdicioneLigacaoEmCursoAoDicionario(Nothing, Ligacao)
            End If
        End If
        If ehStop Then
            FinalizeLigacaoEmCursoNoDicionario(Nothing, Ligacao)
        End If
        If ehBina Then
            AdicioneLigacaoEmCursoAoDicionario(Nothing, Ligacao)
            RemovaOcorrenciaDoDicionario(Ligacao.NumeroDoCanal, Enumeradores.OcorrenciasDoSistema.Linha_Desconectada)
            RemovaOcorrenciaDoDicionario(Ligacao.NumeroDoCanal, Enumeradores.OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware)
        End If
    End Sub
    ''' <summary>
    ''' Reloads the XML list left by the previous run and marks each entry as not recording and not
    ''' in memory, so channels from before the restart do not appear to be recording.
    ''' </summary>
    Private Sub RegistreXmlSoftwareIniciado()

        Dim gravacoes As List(Of LigacaoEmAndamento) = UtilLigacaoEmAndamento.ObtenhaXmlListaDeLigacoes(ProdutosLansaro.TalreNo)
        If gravacoes IsNot Nothing Then
            For Each lig As LigacaoEmAndamento In gravacoes
                lig.Ocorrencia = OcorrenciasDoSistema.Inicializacao_Software
                lig.DataAtualSistema = Now
                lig.EstaGravando = False
                lig.ChamadaEmMemoria = False
                AdicioneLigacaoEmCursoAoDicionario(lig, Nothing)
            Next
        End If


    End Sub
#End Region

    ''' <summary>
    ''' Closes a call on this channel that has not started recording and began 10 or more seconds
    ''' ago. This lets a new caller ID start a new call instead of joining an old one that never got
    ''' audio.
    ''' </summary>
    Private Sub VerifiqueSeEhBinaDeOutraLigacao(ByVal Canal As Integer)
        If Not _DicDeLigacoes.ContainsKey(Canal) Then
            Return
        End If
        Dim Ligacao As Ligacao = _DicDeLigacoes(Canal)
        If Ligacao Is Nothing Then
            Return
        End If
        If Ligacao.IniciouGravacao Then
            Return
        Else
            If DateDiff(DateInterval.Second, Ligacao.DataDeInicioLigacao, Now) >= 10 Then
                FinalizeGravacao(New Object() {Ligacao, New Byte(0) {}, False, False, False, Nothing})
            End If
        End If
    End Sub
    ''' <summary>
    ''' The first digit on an existing call creates the channel's integration timer with that call.
    ''' Each further digit restarts the same timer.
    ''' </summary>
    Private Sub AtualizeDicionarioTimerBinaIntegracao(ByVal Canal As Integer)
        If Not _DicTimerBinaIntegracao.ContainsKey(Canal) Then
            If _DicDeLigacoes.ContainsKey(Canal) Then
                Dim Ligacao As Ligacao = _DicDeLigacoes(Canal)
                _DicTimerBinaIntegracao.Add(Canal, New TimerBinaIntegracao(Ligacao, ObtenhaServicoDeIntegracao()))
            End If

        Else
            Dim TimerBina As TimerBinaIntegracao = _DicTimerBinaIntegracao(Canal)
            TimerBina.ReinicieTimer()
            _DicTimerBinaIntegracao(Canal) = TimerBina
        End If
    End Sub
#Region "Conflito e Habilitação de Canais"
    ''' <summary>
    ''' Failures are only logged. Channels that did not load stay absent from the dictionary and
    ''' therefore count as enabled.
    ''' </summary>
    Private Sub CarregueDicionarioDeCanaisHabilitados()
        Dim Srv As Servicos.ServicoDeCanal
        Dim Lista As List(Of Canal)
        Try
            Srv = New Servicos.ServicoDeCanal()
            Lista = Srv.ObtenhaTodosOsCanais()
            For Each Cnl As Canal In Lista
                _DicCanaisHabilitados(Cnl.NumeroDoCanal) = Cnl.EstaAtivo
            Next
        Catch ex As Exception
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try
    End Sub
    Private Function CanalEstaEmConflito(ByVal Canal As Integer) As Boolean
        Return _DicDeCanaisEmConflito.ContainsKey(Canal) AndAlso _DicDeCanaisEmConflito(Canal).Count > 1
    End Function
    ''' <summary>
    ''' Records a Linha_Desconectada occurrence for the serial read from the frame, using the
    ''' stop-frame layout for type 11 and the other layout otherwise. It then raises a stop with the
    ''' cable flag and an empty buffer. In 24h mode, FinalizaChamadaRecebida keeps today's started
    ''' call running after this stop. The notification is sent on its own thread, which clears
    ''' _EnviandoNotificacao when done.
    ''' </summary>
    Private Sub TrateCanalComTensaoBaixa(ByVal Canal As Integer, ByVal Buffer() As Byte)
        Try
            If Not _EnviandoNotificacao Then

                _EnviandoNotificacao = True
                _UltimaNotificacao = Now()
                Dim SrvOcorrencia As Servicos.ServicoDeOcorrencia = New Servicos.ServicoDeOcorrencia
                Dim Serial As String = ""
                If Buffer(0) = 11 Then
                    Serial = UtilBuffer.ObtenhaSerialBufferDeStop(Buffer)
                Else
                    Serial = UtilBuffer.ObtenhaSerialBufferTensaoBaixa(Buffer)
                End If

                SrvOcorrencia.RegistreOcorrencia(New Ocorrencia(OcorrenciasDoSistema.Linha_Desconectada, ProdutosLansaro.TalreNo, Serial, Now(), Now(), Canal))

                Buffer = New Byte(-1) {}
                TrateStop(Buffer, Canal, False, True)
                AdicioneOcorrenciaAoDicionario(Canal, Enumeradores.OcorrenciasDoSistema.Linha_Desconectada)
                Dim trdNotifique As Threading.Thread = New Threading.Thread(Sub()
                                                                                ObtenhaServicoDeNotificacao().NotifiqueLinhaDesconectada(ProdutosLansaro.TalreNo, Canal, Serial)
                                                                                _EnviandoNotificacao = False
                                                                            End Sub)
                trdNotifique.Start()

            End If
        Catch ex As Exception
            _EnviandoNotificacao = False
            Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Only acts on a disconnected serial: it forgets that serial's channels and removes the serial
    ''' from every conflict list. The inner loop repeats the removal once per list entry, so
    ''' repeated copies of the serial are removed too.
    ''' </summary>
    Private Sub FinalizeDicionariosDeLinhasEmConflito(ByVal Hardware As ConexaoDeHardware)
        Dim c As Integer
        Dim l As Integer
        If Not Hardware.EstaConectado Then
            _DicDeCanalPorSerial.Remove(Hardware.SerialHardware)
            For Each c In _DicDeCanaisEmConflito.Keys
                For l = _DicDeCanaisEmConflito(c).Count - 1 To 0 Step -1
                    If _DicDeCanaisEmConflito(c).Contains(Hardware.SerialHardware) Then
                        _DicDeCanaisEmConflito(c).Remove(Hardware.SerialHardware)
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Recomputes conflicts for every serial and channel pair known so far, not only for the given
    ''' serial and channel.
    ''' </summary>
    Private Sub VerifiqueChoqueDeCanais(ByVal Serial As String, ByVal Canal As Integer)
        For Each serialHard As String In _DicDeCanalPorSerial.Keys
            For Each cnl As Integer In _DicDeCanalPorSerial(serialHard)
                ObtenhaCanaisEmConflito(serialHard, cnl)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Collects the other serials that report the same channel. An empty result makes
    ''' MonteMsgCanaisEmConflito clear the channel's conflict entry.
    ''' </summary>
    Private Sub ObtenhaCanaisEmConflito(ByVal Serial As String, ByVal Canal As Integer)
        Dim seriaisQuePossuemMesmoCanal As List(Of String) = New List(Of String)()
        For Each chvSr As String In _DicDeCanalPorSerial.Keys
            If String.Equals(chvSr, Serial) Then Continue For
            For Each cnl As Integer In _DicDeCanalPorSerial(chvSr)
                If cnl.Equals(Canal) Then
                    seriaisQuePossuemMesmoCanal.Add(chvSr)
                End If
            Next
        Next
        MonteMsgCanaisEmConflito(seriaisQuePossuemMesmoCanal, Canal, Serial)
    End Sub
    ''' <summary>
    ''' For example, if serial Y already lists channel 3 and X now reports it, the list [Y] becomes
    ''' [Y, X] and is stored, so channel 3 is in conflict and its audio is ignored. The log reads
    ''' "Conflito canal 3 - seriais: Y,X". A serial already recorded is not added or logged again.
    ''' </summary>
    Private Sub MonteMsgCanaisEmConflito(ByVal ListaDeSeriaisQuePossuemMesmoCanal As List(Of String), ByVal Canal As Integer, ByVal Serial As String)
        Dim SeriaisCanalRepetido As String = String.Empty
        Dim strSerialAtual As String
        If ListaDeSeriaisQuePossuemMesmoCanal.Count > 0 Then
            For Each strSerialAtual In ListaDeSeriaisQuePossuemMesmoCanal
                SeriaisCanalRepetido = SeriaisCanalRepetido + ","
                SeriaisCanalRepetido = SeriaisCanalRepetido + strSerialAtual
            Next
            If Not _DicDeCanaisEmConflito.ContainsKey(Canal) Then
                ListaDeSeriaisQuePossuemMesmoCanal.Add(Serial)
                _DicDeCanaisEmConflito.Add(Canal, ListaDeSeriaisQuePossuemMesmoCanal)
                GereLogCanaisEmConflito(Canal, SeriaisCanalRepetido, Serial)
            Else
                If Not _DicDeCanaisEmConflito(Canal).Contains(Serial) Then
                    _DicDeCanaisEmConflito(Canal).Add(Serial)
                    GereLogCanaisEmConflito(Canal, SeriaisCanalRepetido, Serial)
                End If
            End If
        End If
        If ListaDeSeriaisQuePossuemMesmoCanal.Count <= 0 Then
            If _DicDeCanaisEmConflito.ContainsKey(Canal) Then
                _DicDeCanaisEmConflito.Remove(Canal)
            End If
        End If
    End Sub
    Private Sub GereLogCanaisEmConflito(ByVal Canal As Integer, ByVal SerialCanalRep As String, ByVal Serial As String)
        ' The separator string starts with a comma, which Substring(1) removes.
        Dim Msg As String = "Conflito canal " & Canal & " - " & "seriais: " & If(SerialCanalRep.Length > 1, SerialCanalRep.Substring(1), SerialCanalRep) & "," & Serial
        UtilLogSistema.GereLog(Msg, ProdutosLansaro.TalreNo)
    End Sub
    ''' <summary>
    ''' A serial seen for the first time is only registered. For a known serial, the channel is
    ''' added if new and its XML snapshot is created blank or refreshed, which also clears the
    ''' connection-loss occurrence because the serial is talking again.
    ''' </summary>
    Private Sub AdicioneCanaisEmConflito(ByVal Serial As String, ByVal Canal As Integer)

        If Not _DicDeCanalPorSerial.ContainsKey(Serial) Then
            Dim Lst As List(Of Integer) = New List(Of Integer)()
            Lst.Add(Canal)

            _DicDeCanalPorSerial.Add(Serial, Lst)
        Else
            If Not _DicDeCanalPorSerial(Serial).Contains(Canal) Then
                _DicDeCanalPorSerial(Serial).Add(Canal)
            End If
            If Not _DicLigacoesEmAndamento.ContainsKey(Canal) Then
                _DicLigacoesEmAndamento.Add(Canal, UtilLigacaoEmAndamento.ObtenhaNovaLigacao(ProdutosLansaro.TalreNo, Canal, False))
            Else
                AdicioneLigacaoEmCursoAoDicionario(_DicLigacoesEmAndamento(Canal))
                RemovaOcorrenciaDoDicionario(Canal, Enumeradores.OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware)
            End If
        End If
    End Sub
    Private Function CanalEstaHabilitado(ByVal Canal As Integer) As Boolean
        If _DicCanaisHabilitados.ContainsKey(Canal) Then
            Return _DicCanaisHabilitados(Canal)
        End If
        Return True
    End Function
#End Region
#Region "Ocorrências de Inicialização e Finalização do Serviço"
    Private Sub GereOcorrenciaInicializacaoSoftwareGravacao()
        ObtenhaServicoOcorrencia().RegistreOcorrencia(New Ocorrencia(OcorrenciasDoSistema.Inicializacao_Software, _
                                                                     ProdutosLansaro.TalreNo, _
                                                                     String.Empty, _
                                                                     Now(), _
                                                                     Date.Now, 0))
    End Sub
    Public Sub GereOcorrenciaFinalizacaoSoftwareGravacao()
        ObtenhaServicoOcorrencia().RegistreOcorrencia(New Ocorrencia(OcorrenciasDoSistema.Finalizacao_Software, _
                                                                     ProdutosLansaro.TalreNo, _
                                                                     String.Empty, _
                                                                     Now(), _
                                                                     Date.Now, 0))
    End Sub
    Private Function ObtenhaTipoOcorrencia(ByVal Hardware As ConexaoDeHardware) As Integer
        If Hardware.EstaConectado Then
            Return Enumeradores.OcorrenciasDoSistema.Conexao_Reestabelecida_com_Hardware
        Else
            Return Enumeradores.OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware
        End If
    End Function
    ''' <summary>
    ''' Overwrites any earlier occurrence on the channel and resets the channel's XML snapshot to a
    ''' fresh one. That fresh snapshot then carries the new occurrence. Console output is given only
    ''' for the three listed codes.
    ''' </summary>
    Private Sub AdicioneOcorrenciaAoDicionario(ByVal Canal As Integer, ByVal Ocorrencia As Integer)
        If _DicionarioDeOcorrencias Is Nothing Then
            _DicionarioDeOcorrencias = New Dictionary(Of Integer, Integer)()
        End If
        If Not _DicionarioDeOcorrencias.ContainsKey(Canal) Then
            _DicionarioDeOcorrencias.Add(Canal, Ocorrencia)
        End If
        _DicionarioDeOcorrencias(Canal) = Ocorrencia
        AdicioneLigacaoEmCursoAoDicionario(UtilLigacaoEmAndamento.ObtenhaNovaLigacao(ProdutosLansaro.TalreNo, Canal, False))
        Select Case Ocorrencia
            Case OcorrenciasDoSistema.Linha_Desconectada
                Console.WriteLine("Cabo Canal " & Str(Canal) & " Linha Desconectada")
            Case OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware
                Console.WriteLine("Cabo Canal " & Str(Canal) & " Cabo Rede Desconectado")
            Case OcorrenciasDoSistema.Sucesso
                Console.WriteLine("Cabo Canal " & Str(Canal) & " OK")
        End Select
    End Sub
    ''' <summary>
    ''' Removes the entry only when it holds this exact occurrence. Clearing Linha_Desconectada
    ''' therefore leaves a connection-loss mark in place. The console line is printed whenever the
    ''' channel had any entry.
    ''' </summary>
    Private Sub RemovaOcorrenciaDoDicionario(ByVal Canal As Integer, ByVal Ocorrencia As Integer)
        If _DicionarioDeOcorrencias Is Nothing Then
            _DicionarioDeOcorrencias = New Dictionary(Of Integer, Integer)()
            Return
        End If
        If Not _DicionarioDeOcorrencias.ContainsKey(Canal) Then
            Return
        End If
        If _DicionarioDeOcorrencias(Canal) = Ocorrencia Then
            _DicionarioDeOcorrencias.Remove(Canal)
        End If
        Select Case Ocorrencia
            Case OcorrenciasDoSistema.Linha_Desconectada
                Console.WriteLine("Cabo Canal " & Str(Canal) & " Linha Conectada")
            Case OcorrenciasDoSistema.Conexao_nterrompida_com_Hardware
                Console.WriteLine("Cabo Canal " & Str(Canal) & " Cabo Rede Conectado")
            Case OcorrenciasDoSistema.Sucesso
                Console.WriteLine("Cabo Canal " & Str(Canal) & " OK")
        End Select
    End Sub
    ''' <summary>
    ''' Any channel without an entry, and any failure, reads as Sucesso.
    ''' </summary>
    Private Function ObtenhaOcorrenciaDoDicionario(ByVal Canal As Integer) As Integer
        Try
            If _DicionarioDeOcorrencias Is Nothing Then
                _DicionarioDeOcorrencias = New Dictionary(Of Integer, Integer)()
                Return OcorrenciasDoSistema.Sucesso
            End If
            If Not _DicionarioDeOcorrencias.ContainsKey(Canal) Then
                Return OcorrenciasDoSistema.Sucesso
            End If
            Return _DicionarioDeOcorrencias(Canal)
        Catch ex As Exception
            Return OcorrenciasDoSistema.Sucesso
        End Try
    End Function
#End Region
#Region "Servicos"
    ''' <summary>
    ''' Each service getter builds its object on first use and returns the same instance afterwards.
    ''' </summary>
    Private Function ObtenhaServicoEscutaTempoReal() As ServicoDeEscutaEmTempoReal
        If _SrvEscutaTempoReal Is Nothing Then
            _SrvEscutaTempoReal = New ServicoDeEscutaEmTempoReal()
        End If
        Return _SrvEscutaTempoReal
    End Function
    Private Function ObtenhaServicoOcorrencia() As ServicoDeOcorrencia
        If _SrvDeOcorrencia Is Nothing Then
            _SrvDeOcorrencia = New ServicoDeOcorrencia()
        End If
        Return _SrvDeOcorrencia
    End Function
    Private Function ObtenhaServicoConexaoHardware() As ServicoDeConexaoDeHardware
        If _ServicoConHardware Is Nothing Then
            _ServicoConHardware = New ServicoDeConexaoDeHardware()
        End If
        Return _ServicoConHardware
    End Function
    Private Function ObtenhaServicoDeLigacao() As ServicoDeLigacao
        If _SrvDeLigacao Is Nothing Then
            _SrvDeLigacao = New ServicoDeLigacao()
        End If
        Return _SrvDeLigacao
    End Function
    ''' <summary>
    ''' Stores the call back under its channel only if the channel already has one, then refreshes
    ''' its XML snapshot as a caller-ID update, which also clears line-down and connection-loss
    ''' marks.
    ''' </summary>
    Private Sub AtualizeDicionarioDeLigacoes(ByVal Canal As Integer, ByVal Ligacao As Ligacao)
        If _DicDeLigacoes IsNot Nothing Then
            If _DicDeLigacoes.ContainsKey(Canal) Then
                _DicDeLigacoes(Canal) = Ligacao
                AtualizexmlLigacaoEmAndamento(Ligacao, False, True)

            End If
        End If
    End Sub
    Private Function ObtenhaConfiguracoesGravacao() As ConfiguracaoGravacao
        Dim SrvConfiguracaoGeral As New Servicos.ServicoDeConfiguracaoGeral()
        Return SrvConfiguracaoGeral.ObtenhaConfiguracaoDeGravacao()
    End Function
    ''' <summary>
    ''' Also stores the result in the field directly, before the caller assigns it again.
    ''' </summary>
    Private Function ObtenhaConfiguracaoMultiLinhas() As ConfiguracaoMultilinhas
        Dim SrvConfiguracaoMultilinhas As Servicos.ServicoDeConfiguracaoMultiLinhas
        SrvConfiguracaoMultilinhas = New Servicos.ServicoDeConfiguracaoMultiLinhas
        _ConfiguracaoMultiLinhas = SrvConfiguracaoMultilinhas.ObtenhaConfiguracoesMultilinhas()
        If _ConfiguracaoMultiLinhas Is Nothing Then
            UtilLogSistema.GereLog("As configurações de gravação não foram efetuadas", ProdutosLansaro.TalreNo)
        End If
        Return _ConfiguracaoMultiLinhas
    End Function
    Private Function ObtenhaServicoDeIntegracao() As ServicoDeIntegracao
        If _SrvIntegracao Is Nothing Then
            _SrvIntegracao = New ServicoDeIntegracao(ProdutosLansaro.TalreNo)
        End If
        Return _SrvIntegracao
    End Function

    Private Function ObtenhaUDPEscutaEmTempoReal() As UDPEscutaTempoReal
        If _UDPTempoReal Is Nothing Then
            _UDPTempoReal = New UDPEscutaTempoReal()
        End If
        Return _UDPTempoReal
    End Function
    Private Function ObtenhaServicoDeNotificacao() As ServicoDeNotificacao
        If _ServicoDeNotificacao Is Nothing Then
            _ServicoDeNotificacao = New ServicoDeNotificacao()
        End If
        Return _ServicoDeNotificacao
    End Function

    Private Function ObtenhaConfiguracaoCanalGravacao() As List(Of ConfiguracaoCanalGravacao)
        Dim SrvConfiguracaoGeral As Servicos.ServicoDeConfiguracaoGeral = New Servicos.ServicoDeConfiguracaoGeral()
        Return SrvConfiguracaoGeral.ObtenhaConfiguracaoCanalGravacao(IdiomasLansaro.Portugues)
    End Function

#End Region
#Region "Protocolo"
    ''' <summary>
    ''' With permission, a call without a protocol gets one built from the start-up code plus the
    ''' count made in this run. For example, a last code of 100 and count 0 gives 100, and the next
    ''' call gets 101. The count advances only when a non-empty protocol was built. Without
    ''' permission, the call is marked with a blank protocol instead.
    ''' </summary>
    Private Sub AdicioneProtocolo(ByVal Canal As Integer)
        Dim podeAdiciionaProtocolo As Boolean = UtilLicenca.getPermissaoEProtocolo()
        If UtilLicenca.getPermissaoEProtocolo() Then
            If _DicDeLigacoes.ContainsKey(Canal) Then
                ' In VB, comparing a String with Nothing treats Nothing as an empty string, so
                ' this is True for both Nothing and "".
                If _DicDeLigacoes.Item(Canal).Protocolo = Nothing Then
                    _DicDeLigacoes.Item(Canal).Protocolo = UtilProtocolo.montaProtocolo(_DicDeLigacoes.Item(Canal), ultimocodigoProtocolo + codigoProtocolo)
                    _DicLigacoesEmAndamento.Item(Canal).Protocolo = _DicDeLigacoes.Item(Canal).Protocolo
                    If Not _DicDeLigacoes.Item(Canal).Protocolo = Nothing Then
                        codigoProtocolo = codigoProtocolo + 1
                    End If
                End If
            End If
        Else
            AdicioneProtocoloNulo(Canal)
        End If
    End Sub
    ''' <summary>
    ''' A single space is not equal to Nothing in the check above, so a call marked here keeps its
    ''' blank protocol and never gets a number later.
    ''' </summary>
    Private Sub AdicioneProtocoloNulo(ByVal Canal As Integer)
        If _DicDeLigacoes.ContainsKey(Canal) Then
            If _DicDeLigacoes.Item(Canal).Protocolo = Nothing Then
                _DicDeLigacoes.Item(Canal).Protocolo = " "
                _DicLigacoesEmAndamento.Item(Canal).Protocolo = _DicDeLigacoes.Item(Canal).Protocolo
            End If
        End If
    End Sub

#End Region
End Class
