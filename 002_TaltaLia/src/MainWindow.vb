Imports System.IO.Ports

''' <summary>
''' Janela principal do sistema, onde sempre a aplicação começa
''' </summary>
Public Class MainWindow

#Region "Propriedades"


    ''' <summary>
    ''' WithEvents means each new SerialPort assigned in ConfiguraPorta gets the DataReceived
    ''' handler moved onto it.
    ''' </summary>
    Private WithEvents _PortaSerial As New SerialPort
#End Region
    'Quando a janela principal é construida
    Public Sub New()

        'inicialização do componentes do XAML
        InitializeComponent()

        ' AppActivate throws when no window has this title, and then nothing else runs. If one is
        ' found, this instance disconnects and closes.
        Try 'Tenta fechar as janelas da porta serial
            AppActivate(Me.Title)
            Me.Desconectar()
            Me.Close()
        Catch ex As Exception 'Não faz nada por que não foi possível fechar
        End Try

    End Sub

    'Exibe no combo box as propriedades salvas
    Private Sub tabPorta_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tabPorta.Loaded
        ' The saved settings hold list indexes, not values, so the XAML item order must not
        ' change.
        Me.cboPorta.SelectedIndex = My.Settings.PortaCOM
        Me.cboBaudRate.SelectedIndex = My.Settings.BaudRate
    End Sub

    'Habilitar o debug
    Private Sub chkDebug_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkDebug.Checked
        Me.HabilitarDebug()
    End Sub

    'função ligada no recbimento de dadosd a porta
    Private Delegate Sub Refresh()
    Private Sub _PortaSerial_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles _PortaSerial.DataReceived
        ' DataReceived runs on a worker thread, so reading and UI updates go to the dispatcher.
        ' SystemIdle lets pending UI work run first.
        Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.SystemIdle, New Refresh(AddressOf Me.MostraDadosRecebidos))
    End Sub

    'Desligando a debug
    Private Sub Window_Closed(sender As System.Object, e As System.EventArgs) Handles MyBase.Closed
        ' Debug is switched off before disconnecting because sending needs an open port. If the
        ' port is closed, EnviaDados tries to open it.
        DesabilitarDebug()
        Desconectar()
    End Sub

    'enviando dados para o sistema
    Private Sub btoEnviar_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btoEnviar.Click
        EnviaDados(txtEnviar.Text)
    End Sub

    'padrões de conexão do dispositivo
    Private Sub btoPadrao_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btoPadrao.Click
        ' Index 5 is 2400 baud and index 0 is COM 1.
        cboBaudRate.SelectedIndex = 5
        cboPorta.SelectedIndex = 0
    End Sub

    'Setando a taxa de transferencia para 115200
    Private Sub bto115200_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles bto115200.Click
        cboBaudRate.SelectedIndex = 12
    End Sub

    'Configurar salvo
    Private Sub btoSalvar_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btoSalvar.Click

        ' When IsChecked is Nothing, the analog path runs.
        If chkHabilitar.IsChecked Then
            ConfiguraDigital()
        Else
            ConfiguraAnalogico()
        End If

    End Sub

    'centraliza as chamdas de MsgBox
    'Pode ser mudado no futuro o modo que ele é exibido
    Public Sub ExibaMsgAdvertencia(ByVal Msg As String)
        MsgBox(Msg, MsgBoxStyle.Exclamation, "Lansaro Terminal")

    End Sub
   

    'centraliza as chamdas de MsgBox
    'Pode ser mudado no futuro o modo que ele é exibido
    Public Sub ExibaMsgSucesso(ByVal Msg As String)
        MsgBox(Msg, MsgBoxStyle.Information, "Lansaro Terminal")

    End Sub

#Region "Funções de configuração"

    'configurando porta
    'Se algo de errado acontecer, a porta pode ser que já esteja aberta
    Private Function ConfiguraPorta()
        Try
            _PortaSerial = New SerialPort()
            _PortaSerial.BaudRate = Val(cboBaudRate.SelectionBoxItem)
            _PortaSerial.PortName = Replace(cboPorta.SelectionBoxItem, " ", "")

            If Not _PortaSerial Is Nothing Then
                Return True
            End If
            Return False
        Catch ex As Exception
            lbMsg.Content = "Erro de confiração da porta"
            Return False
        End Try

    End Function

    'Desconectar da porta, porta pode não estar disponivel na hora de desconectar
    Private Function Desconectar()

        ' Close errors are swallowed, so this always reports success.
        Try
            _PortaSerial.Close()
            _PortaSerial.Dispose()
            btoConectar.Content = "Conectar"
            lbMsg.Content = "Desconectado " + cboPorta.SelectionBoxItem
            Return True
        Catch ex As Exception
            'Erro ao fecahr a porta
            Return True
        End Try

    End Function

#End Region

    'conectar e desconetar da porta
    Private Sub btoConectar_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btoConectar.Click

        ' The button caption is the only connection flag. These texts must match the ones set in
        ' Conectar and Desconectar.
        If btoConectar.Content = "Desconectar" Then
            Desconectar()
        Else
            Conectar()
        End If
    End Sub

    'envia dados para a porta serial
    Public Sub EnviaDados(ByVal Dados As String)
        Try

            If btoConectar.Content = "Desconectar" Then

                _PortaSerial.Write(Dados)
                txtDadosEnviados.Text = Dados
            Else
                ' Sending while disconnected tries one connection first.
                Me.Conectar()
                If btoConectar.Content = "Desconectar" Then

                    _PortaSerial.Write(Dados)
                    txtDadosEnviados.Text = Dados
                Else
                    GoTo ExibeMsgAdvertencia
                End If
            End If
        Catch ex As Exception
            GoTo ExibeMsgAdvertencia
        End Try
        Exit Sub

ExibeMsgAdvertencia:
        ' A message box is shown only on the digital tab. Other tabs get the label text.
        If (tabUnoconfigDigital.IsSelected) Then
            ExibaMsgAdvertencia(ConstanteTerminal.MSG_ERRO_ABRIR_PORTA)
        Else
            lbMsg.Content = ConstanteTerminal.MSG_ERRO_ABRIR_PORTA
        End If


    End Sub

    'conctar a porta serial
    Private Function Conectar()
        Try

            If ConfiguraPorta() Then

                If Not _PortaSerial.IsOpen Then
                    _PortaSerial.Open()

                    If _PortaSerial.IsOpen Then
                        btoConectar.Content = "Desconectar"
                        lbMsg.Content = "Conectado " + cboPorta.SelectionBoxItem + " Baud rate " + cboBaudRate.SelectionBoxItem
                        ' Settings are saved only after the port has really opened.
                        My.Settings.PortaCOM = cboPorta.SelectedIndex
                        My.Settings.BaudRate = cboBaudRate.SelectedIndex
                        My.Settings.Save()
                        Return True
                    End If
                Else
                    'Porta ja esta aberta
                    Return True
                End If

            End If
            Return False
        Catch ex As Exception
            lbMsg.Content = "Falha na conexão " + cboPorta.SelectionBoxItem
            Return False
        End Try


    End Function


    'Habiltiar o debug
    Private Sub HabilitarDebug()
        EnviaDados("B")
    End Sub

    'Desabilitar o debug, que é chamado no fechamento do sistema
    Private Sub DesabilitarDebug()
        EnviaDados("N")
    End Sub
  
    'A função que mostr adados recebidos da plaquinha
    Private Sub MostraDadosRecebidos()
        ' Data arriving after disconnect is never read.
        If Not btoConectar.Content = "Conectar" Then
            If Me.chkCRLF.IsChecked Then
                ' Newest chunk goes on top. ReadExisting returns whatever is buffered, so one
                ' chunk may be a partial line.
                Me.txtRecepcao.Text = Me._PortaSerial.ReadExisting() & vbCrLf & Me.txtRecepcao.Text
            Else
                Me.txtRecepcao.Text = Me.txtRecepcao.Text & Me._PortaSerial.ReadExisting
            End If
        End If

    End Sub

#Region "funções de configuração, digitais ou analogicas"


    'enviar tensão
    Private Sub ConfiguraAnalogico()
        EnviaDados("T")
        MsgBox("Uma configuração de tensão é necessária: Retire o telefone do gancho por 15 segundos.")

    End Sub


    Private Sub ConfiguraDigital()
        ' The command is "L", the sensitivity text, then the silence index. Str puts a leading
        ' space before a positive number, so Replace strips it. For sensitivity 30 and index 1
        ' this sends "L301". Index 10 sends "L3010", so the length varies.
        EnviaDados("L" & Me.cboSensibilidade.SelectionBoxItem & Replace(Str(cboSilencio.SelectedIndex), " ", ""))
    End Sub

#End Region

    'Desablitar o debug no sistema
    Private Sub chkDebug_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkDebug.Unchecked
        DesabilitarDebug()
    End Sub

    'bloqueia a seleção de tempo de silencio quando desmarcado o checkbox
    Private Sub chkHabilitar_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkHabilitar.Unchecked
        cboSilencio.IsEnabled = False
        cboSensibilidade.IsEnabled = False
    End Sub

    'Libera a seleção de tempo de silencio quando marcado o checkbox
    Private Sub chkHabilitar_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkHabilitar.Checked
        cboSilencio.IsEnabled = True
        cboSensibilidade.IsEnabled = True
    End Sub
End Class
