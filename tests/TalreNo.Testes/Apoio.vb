Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Lansaro_Componentes
Imports Lansaro_Componentes.ObjetosDeNegocio
Imports Lansaro_Componentes.Servicos

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Uma pasta de dados por teste, configurada como o configurador a deixaria, e os pacotes que
''' os gravadores EVO enviam.
''' </summary>
Public Module Apoio
    ''' <summary>
    ''' Port counter shared by all tests. It is incremented before each use, so the first data
    ''' folder gets 47101 and every later one a fresh port that no earlier manager can still be
    ''' listening on.
    ''' </summary>
    Private _Porta As Integer = 47100

    ''' <summary>Cria a pasta de dados do teste e devolve a porta UDP configurada.</summary>
    Public Function NovaPastaDeDados(Optional ByVal TempoMaximo As Integer = 60, Optional ByVal TempoMinimo As Integer = 0) As Integer
        ' A new GUID per call gives each test an empty folder of its own under the system temp
        ' directory.
        Dim Pasta As String = Path.Combine(Path.GetTempPath(), "TalreNoTestes", Guid.NewGuid().ToString("N"))
        ' Dados.Pasta() and the recordings folder checked below resolve against this folder. A
        ' child process started later inherits the variable too.
        Environment.SetEnvironmentVariable(Dados.VARIAVEL_PASTA, Pasta)
        _Porta += 1
        ' The recordings path sits inside the test folder, so ArquivosGravados and the call
        ' records look in the same place.
        Dados.Grave("ConfiguracaoGravacao", New ConfiguracaoGravacao With {
            .CaminhoArquivoDeAudio = Path.Combine(Pasta, "Gravacoes"),
            .TempoDuracaoMaximaGravacao = TempoMaximo,
            .TempoDuracaoMinimaGravacao = TempoMinimo})
        Dados.Grave("ConfiguracaoMultilinhas", New ConfiguracaoMultilinhas(0, _Porta))
        Return _Porta
    End Function

    ''' <summary>
    ''' Managers started by the current test, kept so Dispose can close them. It is shared module
    ''' state, which relies on the assembly attribute above that turns off parallel tests.
    ''' </summary>
    Private _Gerentes As New List(Of TalreNo.GerenteDeGravacao)

    ''' <summary>
    ''' The manager is started exactly as Main starts it, and it is registered before it is returned
    ''' so PareOsGerentes can reach it.
    ''' </summary>
    Public Function Inicie() As TalreNo.GerenteDeGravacao
        Dim Gerente As New TalreNo.GerenteDeGravacao()
        Gerente.InicieGravacaoMultiLinhas()
        _Gerentes.Add(Gerente)
        Return Gerente
    End Function

    ''' <summary>Fecha o UDP dos gerentes do teste, para que não escrevam na pasta do próximo.</summary>
    Public Sub PareOsGerentes()
        ' The UDP server is read by reflection from the non-public instance property "_UDP". If
        ' that name changes, Campo is Nothing and the loop throws NullReferenceException.
        Dim Campo As Reflection.PropertyInfo = GetType(TalreNo.GerenteDeGravacao).GetProperty("_UDP", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For Each Gerente As TalreNo.GerenteDeGravacao In _Gerentes
            CType(Campo.GetValue(Gerente), UDPServidor).FinalizeConexoesUDP()
        Next
        ' Clearing the list keeps the next test from closing managers that are already closed.
        _Gerentes.Clear()
    End Sub

    Public Sub Envie(ByVal Porta As Integer, ByVal Pacote As Byte())
        Using Udp As New UdpClient()
            ' Each datagram goes from a new ephemeral client to loopback on the given port.
            Udp.Send(Pacote, Pacote.Length, "127.0.0.1", Porta)
        End Using
        ' Consecutive datagrams are spaced by at least 5 ms, so a 30-frame call takes roughly 160
        ' ms to send.
        Threading.Thread.Sleep(5)
    End Sub

    Public Function PacoteComSerial(ByVal Tipo As Byte, ByVal Canal As Integer, ByVal Serial As String) As Byte()
        ' The channel goes on the wire zero-based: channel 1 becomes byte 0. Channel 0 would make
        ' CByte(-1) throw OverflowException. The serial follows as ASCII after the four-byte
        ' header.
        Return New Byte() {Tipo, CByte(Canal - 1), 0, 0}.Concat(Encoding.ASCII.GetBytes(Serial)).ToArray()
    End Function

    Public Function PacoteDeAudio(ByVal Canal As Integer, ByVal Amostras As Byte()) As Byte()
        ' An audio packet is type byte 10, the zero-based channel, and then the raw samples with
        ' no other header.
        Return New Byte() {10, CByte(Canal - 1)}.Concat(Amostras).ToArray()
    End Function

    ''' <summary>
    ''' The values are 100 plus a remainder from 0 to 96. With seed 7, i=0 gives 107 and i=13 gives
    ''' (91+7) Mod 97 = 1, so 101.
    ''' </summary>
    Public Function Amostras(ByVal Quantidade As Integer, ByVal Semente As Integer) As Byte()
        ' De 100 a 196: nunca Asc("b"), que no byte 2 faz do pacote um dígito de bina.
        Return Enumerable.Range(0, Quantidade).Select(Function(i) CByte(100 + (i * 7 + Semente) Mod 97)).ToArray()
    End Function

    ''' <summary>Envia uma ligação: status com o serial, os quadros de áudio e o stop.</summary>
    Public Function EnvieLigacao(ByVal Porta As Integer, ByVal Canal As Integer, ByVal Serial As String, ByVal Quadros As Integer) As Byte()
        ' A call is the serial packet of type 12, then the audio frames, then a type 11 packet
        ' with the same serial.
        Envie(Porta, PacoteComSerial(12, Canal, Serial))
        Dim Audio As New List(Of Byte)
        For q As Integer = 0 To Quadros - 1
            ' Each frame is 160 bytes with seed q*7, so the frames differ. Thirty frames return
            ' 4800 bytes.
            Dim Quadro As Byte() = Amostras(160, q * 7)
            Audio.AddRange(Quadro)
            Envie(Porta, PacoteDeAudio(Canal, Quadro))
        Next
        Envie(Porta, PacoteComSerial(11, Canal, Serial))
        ' The concatenated samples are returned so tests can compare them byte for byte with what
        ' was written or forwarded.
        Return Audio.ToArray()
    End Function

    ''' <summary>
    ''' Polls the condition every 100 ms until it holds or the wall-clock deadline passes. The
    ''' condition is checked before the first sleep, so one already true returns True at once.
    ''' </summary>
    Public Function Espere(ByVal Condicao As Func(Of Boolean), Optional ByVal Segundos As Integer = 10) As Boolean
        Dim Limite As Date = Now.AddSeconds(Segundos)
        Do Until Condicao()
            ' False is returned only after a check that failed past the deadline, so the condition
            ' gets one last look.
            If Now > Limite Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Function LigacoesDoCanal(ByVal Canal As Integer) As List(Of Ligacao)
        ' Reads the whole "Ligacoes" list each time, so polling sees calls the service saves
        ' later.
        Return Dados.LeiaLista(Of Ligacao)("Ligacoes").Where(Function(l) l.NumeroDoCanal = Canal).ToList()
    End Function

    Public Function OcorrenciasDoSerial(ByVal Serial As String) As List(Of Ocorrencia)
        Return Dados.LeiaLista(Of Ocorrencia)("Ocorrencias").Where(Function(o) o.SerialHardware = Serial).ToList()
    End Function

    Public Function ArquivosGravados(ByVal Extensao As String) As String()
        Dim Pasta As String = Path.Combine(Dados.Pasta(), "Gravacoes")
        If Not Directory.Exists(Pasta) Then Return New String() {}
        ' Returns an empty array, not an exception, before the service has created the recordings
        ' folder. Subfolders such as the per-day folder are searched too.
        Return Directory.GetFiles(Pasta, "*" & Extensao, SearchOption.AllDirectories)
    End Function

    ''' <summary>Um servidor de integração em 127.0.0.1, registrado para o produto do serviço.</summary>
    Public Function NovoServidorDeIntegracao() As UdpClient
        ' Binding to port 0 lets the system pick a free loopback port.
        Dim Servidor As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        ' With this timeout, Receive throws SocketException after 8 s, so a missing message fails
        ' the test instead of hanging it.
        Servidor.Client.ReceiveTimeout = 8000
        Dim Porta As Integer = CType(Servidor.Client.LocalEndPoint, IPEndPoint).Port
        Dim Lista As New List(Of ConfiguracaoServidorDeIntegracao) From {New ConfiguracaoServidorDeIntegracao("127.0.0.1", Porta.ToString())}
        ' Saves a single integration server for product IP_EVO, so the service sends its messages
        ' to this socket.
        Call New ServicoDeConfiguracaoDeIntegracao().GraveConfiguracaoDeIntegracao(New ConfiguracaoDeIntegracao(Enumeradores.ProdutosLansaro.IP_EVO, Lista))
        Return Servidor
    End Function

    ''' <summary>Recebe até ter uma mensagem que comece com cada prefixo.</summary>
    Public Function RecebaMensagens(ByVal Servidor As UdpClient, ByVal ParamArray Prefixos As String()) As List(Of String)
        Dim Mensagens As New List(Of String)
        Dim Origem As New IPEndPoint(IPAddress.Any, 0)
        ' Keeps receiving until every prefix is matched by the start of some message. Other
        ' messages are kept in the list too. With no prefixes it returns an empty list at once.
        Do Until Prefixos.All(Function(p) Mensagens.Any(Function(m) m.StartsWith(p)))
            Mensagens.Add(Encoding.UTF8.GetString(Servidor.Receive(Origem)))
        Loop
        Return Mensagens
    End Function
End Module

''' <summary>Um servidor SMTP mínimo em 127.0.0.1 que guarda o texto de cada mensagem recebida.</summary>
Public Class ServidorSmtp
    Implements IDisposable
    ''' <summary>
    ''' Port 0 gives a free loopback port, which the Porta property reports.
    ''' </summary>
    Private ReadOnly _Ouvinte As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Concurrent because the accept thread adds to it while the test thread reads it.
    ''' </summary>
    Public ReadOnly Mensagens As New Concurrent.ConcurrentQueue(Of String)

    Public Sub New()
        _Ouvinte.Start()
        ' A background thread keeps the test process from waiting on this loop at exit.
        Call New Threading.Thread(AddressOf Atenda) With {.IsBackground = True}.Start()
    End Sub

    Public ReadOnly Property Porta As Integer
        Get
            Return CType(_Ouvinte.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Atenda()
        Try
            Do
                ' Handles one client at a time. With CRLF line endings and AutoFlush on, each
                ' reply reaches the client as soon as it is written.
                Using Cliente As TcpClient = _Ouvinte.AcceptTcpClient(), Leitor As New StreamReader(Cliente.GetStream()), Escritor As New StreamWriter(Cliente.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Escritor.WriteLine("220 teste")
                    Dim Linha As String = Leitor.ReadLine()
                    Do While Linha IsNot Nothing AndAlso Not Linha.StartsWith("QUIT")
                        ' After "354", lines are collected up to a lone "." and stored as one
                        ' message. The "250" below then acknowledges the whole message.
                        If Linha.StartsWith("DATA") Then
                            Escritor.WriteLine("354 envie")
                            Dim Texto As New StringBuilder()
                            Linha = Leitor.ReadLine()
                            Do Until Linha = "."
                                Texto.AppendLine(Linha)
                                Linha = Leitor.ReadLine()
                            Loop
                            Mensagens.Enqueue(Texto.ToString())
                        End If
                        ' Every command other than DATA and QUIT gets the same "250" reply, which
                        ' is enough for a client to send.
                        Escritor.WriteLine("250 ok")
                        Linha = Leitor.ReadLine()
                    Loop
                    Escritor.WriteLine("221 tchau")
                End Using
            Loop
        Catch ex As SocketException
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the listener makes the pending AcceptTcpClient throw SocketException, which the
    ''' catch absorbs, ending the thread.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Ouvinte.Stop()
    End Sub
End Class
