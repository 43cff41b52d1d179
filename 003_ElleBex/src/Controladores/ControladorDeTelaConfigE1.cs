/*
 * Loads the E1 configuration (R2 or ISDN signalling, board count, activation key) into a ConfigE1
 * screen and saves it back. Loading builds one ConfigPlacaE1 panel per board, taking each board's
 * settings from a dictionary that is filled from the configuration service on first use and
 * cached. Saving runs in a fixed order: e-mail settings, then integration settings, then
 * validation, then the E1 and board writes. After a successful save the board panels are rebuilt
 * from freshly reloaded settings. The service instance is created on first use and then reused.
 */
using System;
using System.Collections.Generic;
using ElleBex.UserControls;
using Lansaro_Componentes;

namespace ElleBex.Controladores
{
    class ControladorDeTelaConfigE1
    {
        /// <summary>
        /// Every method dereferences this, so the controller must be built with the screen-taking
        /// constructor; the parameterless one leaves it null.
        /// </summary>
        ConfigE1 _Tela = null;

        /// <summary>
        /// Board settings keyed by board number; null means not loaded yet, or discarded so the
        /// next lookup reloads from the service.
        /// </summary>
        Dictionary<Int32, ConfiguracaoPlacaE1> _DicConfigPlaca = null;
        ServicoDeConfiguracaoE1 _SrvConfigE1 = null;

        /// <summary>
        /// Leaves _Tela null, so no other method can be called on an instance built this way.
        /// </summary>
        public ControladorDeTelaConfigE1()
        { }
        public ControladorDeTelaConfigE1(ConfigE1 Tela)
        {
            _Tela = Tela;
        }

        public void InicieTela()
        {
            try
            {
                // The screen is handed to both child controls before they load, so they can reach
                // it while loading.
                _Tela.UsrConfigEmail.TelaEmConfiguracao = _Tela;

                _Tela.UsrConfigIntegracao.TelaEmConfiguracao = _Tela;

                _Tela.UsrConfigEmail.CarregueConfiguracoes();

                _Tela.UsrConfigIntegracao.CarregueConfiguracoes();

                // Runs last, after both child controls have loaded their own settings.
                CarregueConfigE1();
            }
            catch (Exception ex)
            {
                // Any failure is logged and swallowed, so the screen opens with whatever was
                // filled in before the exception.
                Lansaro_Componentes.Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex);
            }
        }

        /// <summary>
        /// When the service returns no configuration, the screen fields and board panels are left
        /// as they were.
        /// </summary>
        public void CarregueConfigE1()
        {
            ConfiguracaoE1 oCfg = obtenhaServicoDeConfigE1().ObtenhaConfiguracaoE1();

            if (oCfg != null)
            {
                _Tela.ehR2                   = oCfg.ehSinalizacaoR2;
                // The two signalling flags are always opposite: ISDN is set exactly when R2 is
                // not.
                _Tela.ehISDN                 = !oCfg.ehSinalizacaoR2;
                _Tela.QtdePlacas             = oCfg.QtdePlacas;
                _Tela.ChaveAtivacao          = oCfg.ChaveRegistro;

                _Tela.UltimaConfiguracao = oCfg;

                // No reset here, so an already loaded board dictionary is reused rather than read
                // again.
                criaConfiguracaoPlaca(oCfg.QtdePlacas,false);
            }
        }

        /// <summary>
        /// Rebuilds the board panel stack for boards 1 to QtdePlaca. With ResetaConfig true, cached
        /// settings are dropped first and reloaded from the service.
        /// </summary>
        private void criaConfiguracaoPlaca(Int32 QtdePlaca,Boolean ResetaConfig)
        {
            ConfigPlacaE1 configPlacaTela = null;

            // Cleared first, so the stack only ever holds panels from this call.
            _Tela.stackPlaca.Children.Clear();

            if (ResetaConfig)
                _DicConfigPlaca = null;

            // A count of zero or less adds no panels. A board with no stored settings is skipped,
            // so the stack can have gaps; for example, with a count of 3 and settings only for
            // boards 1 and 3, two panels are shown.
            for (int i = 1; i <= QtdePlaca; i++)
            {
                configPlacaTela = obtenhaConfigPlaca(i);

                if(configPlacaTela != null)
                    _Tela.stackPlaca.Children.Add(configPlacaTela);
            }
        }

        /// <summary>
        /// Returns null when no stored settings exist for the board. The caller treats null as "no
        /// panel".
        /// </summary>
        private ConfigPlacaE1 obtenhaConfigPlaca(Int32 Placa)
        {
            ConfiguracaoPlacaE1 oConfigPlaca = obtenhaConfiguracaoDaPlaca(Placa);

            if (oConfigPlaca != null)
            {
                // Property names differ slightly between the two types; for example,
                // InverterBinaRamalEfetuada feeds InverteBinaRamalEfetuada, and
                // RetiraPrimeiroCaracterRecebida feeds RetiraPrimeiroCaracter.
                return new ConfigPlacaE1(){ Placa = Placa,
                                            RetiraPrimeiroCaracter  = oConfigPlaca.RetiraPrimeiroCaracterRecebida,
                                            InverteTxRx             = oConfigPlaca.InverteTxRx,
                                            InverteBinaRamalEfetuada= oConfigPlaca.InverterBinaRamalEfetuada,
                                            InverteBinaRamalRecebida= oConfigPlaca.InverterBinaRamalRecebida,
                                            QtdeConsiderarRamalEfetuada = oConfigPlaca.QtdeConsiderarRamalEfetuada,
                                            QtdeConsiderarRamalRecebida = oConfigPlaca.QtdeConsiderarRamalRecebida };
            }

            return null;
        }

        private ConfiguracaoPlacaE1 obtenhaConfiguracaoDaPlaca(Int32 Placa)
        {
            // Lazy load: the service is read only on the first lookup or the first lookup after a
            // reset.
            if (_DicConfigPlaca == null)
                carregueConfiguracaoDasPlacas();

            if(_DicConfigPlaca != null)
            {
                if (_DicConfigPlaca.ContainsKey(Placa))
                    return _DicConfigPlaca[Placa];
            }    

            return null;
        }

        /// <summary>
        /// The dictionary is assigned before the service is read. It uses its own new service
        /// instance rather than the cached _SrvConfigE1.
        /// </summary>
        private void carregueConfiguracaoDasPlacas()
        {
            _DicConfigPlaca = new Dictionary<Int32, ConfiguracaoPlacaE1>();

            ServicoDeConfiguracaoE1 oSrv = new ServicoDeConfiguracaoE1();

            List<ConfiguracaoPlacaE1> lstPlacas = oSrv.ObtenhaConfiguracaoPlacaE1();

            foreach (ConfiguracaoPlacaE1 oConfig in lstPlacas)
            {
                // If the service returns the same board number twice, the first entry is kept and
                // later ones are ignored.
                if (!_DicConfigPlaca.ContainsKey(oConfig.Placa))
                    _DicConfigPlaca.Add(oConfig.Placa, oConfig);
            }
        }


        /// <summary>
        /// Returns false without touching integration or E1 settings when the e-mail save fails.
        /// </summary>
        public bool SalveConfigE1()
        {
            if (salveConfiguracaoEmail())
            {
                // The integration save result is not checked. The method's result depends only on
                // the e-mail save and the E1 save.
                _Tela.UsrConfigIntegracao.SalveConfiguracaoDeIntegracao();

                return salveConfiguracoesE1();
            }
            else
                return false;
        }

        private bool salveConfiguracaoEmail()
        {
            return _Tela.UsrConfigEmail.SalveConfiguracaoDeEmail();
        }

        private bool salveConfiguracoesE1()
        {
            // Validation runs before anything is written, so QtdePlacas.Value below always has a
            // value.
            if (configE1Ok())
            {
                obtenhaServicoDeConfigE1().GraveConfiguracaoE1(new ConfiguracaoE1(_Tela.ehR2, _Tela.QtdePlacas.Value, _Tela.ChaveAtivacao));

                obtenhaServicoDeConfigE1().GraveConfiguracaoPlacaE1(userControlToListaConfigPlaca());

                // After a successful save the activation key field is locked and the first tab is
                // shown again.
                _Tela.txtAtivacao.IsEnabled = false;
                
                _Tela.tabConfigE1.SelectedIndex = 0;

                // Passing true discards the cached board settings, so the rebuilt panels come from
                // what was just written.
                criaConfiguracaoPlaca(_Tela.QtdePlacas.Value,true);

                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Always returns exactly four entries, for boards 1 to 4, whatever the board count on
        /// screen.
        /// </summary>
        private List<ConfiguracaoPlacaE1> userControlToListaConfigPlaca()
        {
            List<ConfiguracaoPlacaE1> lstConfigPlaca = new List<ConfiguracaoPlacaE1>();

            ConfigPlacaE1 userControl   = null;

            // Example: with panels only for boards 1 and 2, boards 3 and 4 get the default entry
            // from the else branch.
            for (int i = 1; i <= 4; i++)
            {
                userControl = obtenhaUserControlPlaca(i);

                if (userControl != null)
                {
                    // An empty count on a panel is stored as 0. The constructor takes both counts
                    // before both inversion flags, which is a different order from the panel
                    // properties.
                    lstConfigPlaca.Add(new ConfiguracaoPlacaE1(userControl.Placa,
                                                               userControl.RetiraPrimeiroCaracter,
                                                               userControl.InverteTxRx,
                                                               userControl.QtdeConsiderarRamalEfetuada.HasValue ? userControl.QtdeConsiderarRamalEfetuada.Value : 0,
                                                               userControl.QtdeConsiderarRamalRecebida.HasValue ? userControl.QtdeConsiderarRamalRecebida.Value : 0,
                                                               userControl.InverteBinaRamalEfetuada,
                                                               userControl.InverteBinaRamalRecebida));
                }
                else
                {
                    // Default for a board with no panel: remove-first-character on, every other
                    // flag off, both counts 0.
                    lstConfigPlaca.Add(new ConfiguracaoPlacaE1(i, true, false, 0, 0, false, false));
                }   
            }

            return lstConfigPlaca;
        }

        /// <summary>
        /// Returns the first panel whose Placa matches, or null when none does.
        /// </summary>
        private ConfigPlacaE1 obtenhaUserControlPlaca(Int32 Placa)
        {
            // The explicit element type makes foreach cast every child, so stackPlaca must contain
            // only ConfigPlacaE1 controls.
            foreach (ConfigPlacaE1 userControl in _Tela.stackPlaca.Children)
            {
                if (userControl.Placa.Equals(Placa))
                    return userControl;
            }

            return null;
        }

        /// <summary>
        /// Checks the board count first and the activation key second, and reports only the first
        /// problem found. Each failure shows a warning, switches to the first tab and focuses the
        /// offending field.
        /// </summary>
        private bool configE1Ok()
        {
            if (!_Tela.QtdePlacas.HasValue)
            {
                UtilMsgBox.ExibaMsgAdvertencia("A quantidade de placas não foi informada ou é inválida.");

                _Tela.tabConfigE1.SelectedIndex = 0;

                // The count field is cleared before focusing, because an invalid entry shows up as
                // a missing value.
                _Tela.txtQtdePlaca.Clear();
                _Tela.txtQtdePlaca.Focus();

                return false;
            }
            else if (UtilValidaCampo.CampoEstaVazio(_Tela.ChaveAtivacao))
            {
                UtilMsgBox.ExibaMsgAdvertencia("A chave de ativação do produto deve ser informada.");

                _Tela.tabConfigE1.SelectedIndex = 0;

                _Tela.txtAtivacao.Focus();

                return false;
            }
           
            return true;
        }

        /// <summary>
        /// Creates the service on first use and returns the same instance on every later call.
        /// </summary>
        private ServicoDeConfiguracaoE1 obtenhaServicoDeConfigE1()
        {
            if (_SrvConfigE1 == null)
                _SrvConfigE1 = new ServicoDeConfiguracaoE1();

            return _SrvConfigE1;
        }
    }
}
