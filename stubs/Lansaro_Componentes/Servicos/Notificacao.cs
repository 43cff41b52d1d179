// Stand-in for the maker's Lansaro_Componentes: e-mail and notification settings of each
// product, and the e-mails sent through the configured SMTP server when the flags ask.
using System.Net;
using System.Net.Mail;
using Lansaro_Componentes.Enumeradores;
using Lansaro_Componentes.ObjetosDeNegocio;

namespace Lansaro_Componentes.Servicos
{
    public class ServicoDeConfiguracaoDeNotificacao
    {
        static string NomeEmail(ProdutosLansaro Produto) => "Email_" + (int)Produto;
        static string NomeNotificacao(ProdutosLansaro Produto) => "Notificacao_" + (int)Produto;

        public ConfiguracaoDeEmail ObtenhaConfiguracaoDeEmail(ProdutosLansaro Produto) => Dados.Leia<ConfiguracaoDeEmail>(NomeEmail(Produto));

        /// <summary>The e-mail settings saved for any product, offered to a product that has none.</summary>
        public ConfiguracaoDeEmail ObtenhaConfiguracaoDeEmailPadrao() =>
            Enum.GetValues<ProdutosLansaro>().Distinct().Select(ObtenhaConfiguracaoDeEmail).FirstOrDefault(c => c != null);

        public void SalveConfiguracaoDeEmail(ConfiguracaoDeEmail Config) => Dados.Grave(NomeEmail(Config.ProdutoLansaro), Config);

        public void RemovaNotificaoEmail(ProdutosLansaro Produto)
        {
            Dados.Remova(NomeEmail(Produto));
            Dados.Remova(NomeNotificacao(Produto));
        }

        public NotificacaoEvoIP ObtenhaConfiguracaoNotificacaoEvoIP() => Dados.Leia<NotificacaoEvoIP>(NomeNotificacao(ProdutosLansaro.EvoIp));
        public void SalveConfiguracaoDeNotificacaoEvoIP(NotificacaoEvoIP Config) => Dados.Grave(NomeNotificacao(ProdutosLansaro.EvoIp), Config);
        public NotificacaoMonolinha ObtenhaConfiguracaoNotificacaoMonolinha() => Dados.Leia<NotificacaoMonolinha>(NomeNotificacao(ProdutosLansaro.MonoLinha));
        public void SalveConfiguracaoDeNotificacaoMonolinha(NotificacaoMonolinha Config) => Dados.Grave(NomeNotificacao(ProdutosLansaro.MonoLinha), Config);
        public NotificacaoE1 ObtenhaConfiguracaoNotificacaoE1() => Dados.Leia<NotificacaoE1>(NomeNotificacao(ProdutosLansaro.E1));
        public void SalveConfiguracaoDeNotificacaoE1(NotificacaoE1 Config) => Dados.Grave(NomeNotificacao(ProdutosLansaro.E1), Config);
    }

    public class ServicoDeNotificacao
    {
        readonly ServicoDeConfiguracaoDeNotificacao _Config = new ServicoDeConfiguracaoDeNotificacao();

        public void NotifiquePercaConexaoHardware(ProdutosLansaro Produto, string Serial)
        {
            var flags = _Config.ObtenhaConfiguracaoNotificacaoEvoIP();
            if (flags != null && flags.PercaConexao)
                Envie(Produto, "Perda de conexão com o gravador", "O gravador " + Serial + " parou de enviar dados em " + DateTime.Now + ".");
        }

        public void NotifiqueLinhaDesconectada(ProdutosLansaro Produto, int Canal, string Serial)
        {
            var flags = _Config.ObtenhaConfiguracaoNotificacaoEvoIP();
            if (flags != null && flags.NotificaLinhaDesconectada)
                Envie(Produto, "Linha desconectada", "A linha do canal " + Canal + " do gravador " + Serial + " foi desconectada em " + DateTime.Now + ".");
        }

        void Envie(ProdutosLansaro Produto, string Assunto, string Texto)
        {
            var email = _Config.ObtenhaConfiguracaoDeEmail(Produto);
            if (email == null || email.ListaDeDestinatarios.Count == 0) return;
            try
            {
                using (var smtp = new SmtpClient(email.Smtp, int.Parse(email.Porta)))
                using (var msg = new MailMessage { From = new MailAddress(email.Remetente), Subject = Assunto, Body = Texto })
                {
                    email.ListaDeDestinatarios.ForEach(d => msg.To.Add(d));
                    if (!string.IsNullOrEmpty(email.Senha))
                        smtp.Credentials = new NetworkCredential(email.Remetente, email.SenhaDescritpografada);
                    smtp.Send(msg);
                }
            }
            catch (Exception ex)
            {
                Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex);
            }
        }
    }
}
