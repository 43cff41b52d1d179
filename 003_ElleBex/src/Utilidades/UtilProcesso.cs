 /*
  * Static helpers that query, start and stop one Windows service through ServiceController and
  * kill the processes of monitored executables. Each service method opens its own
  * ServiceController, disposes it in finally and turns exceptions into a false result. The start
  * and stop methods also show a warning box on failure. MainWindow calls PareServicoDeGravacao
  * and, only if it returns true, the process-killing method. That method gets its executable list
  * from a ServicoDeGerenciadorDeServicos that is created once and cached in a static field.
  */
 using Lansaro_Componentes.Servicos;
 using System;
 using System.Collections.Generic;
 using System.Diagnostics;
 using System.ServiceProcess;
 using Lansaro_Componentes.ObjetosDeNegocio;
 
 namespace ElleBex.Utilidades
 {
     class UtilProcesso
     {
         /// <summary>
         /// Created on first use by ObtenhaServicoGerenciador and reused for the rest of the
         /// process.
         /// </summary>
         static ServicoDeGerenciadorDeServicos _SrvGerenciador = null;

         
         public static void FinalizeTodosProcessosLansaro()
         {
             /*Finaliza todos processos das aplicações Lansaro que estão em execução*/
             try
             {
                 Process[] ListaP = null;
                 // Any exception here or while killing ends the whole loop, so processes after the
                 // failing one keep running and a single warning is shown.
                 List<ArquivoExeParaMonitoramento> ListaARE = ObtenhaServicoGerenciador().ObtenhaArquivosExeParaMonitoramento();
                 foreach (ArquivoExeParaMonitoramento ARE in ListaARE)
                 {
                     // GetProcessesByName expects a name without extension, so "app.exe" becomes
                     // "app". Replace is case-sensitive and removes every ".exe" occurrence in the
                     // name.
                     ListaP = Process.GetProcessesByName(ARE.NomeDoArquivo.Replace(".exe", "").Trim());
                     foreach (var item in ListaP)
                     {
                         // using disposes each Process handle after Kill. If Kill throws, for
                         // example on access denied, control goes to the catch below.
                         using (item) item.Kill();
                     }
                 }
             }
             catch (Exception)
             {
                 ElleBex.Utilidades.UtilMsgBox.ExibaMsgAdvertencia("Não foi possivel parar os serviços de gravação da Lansaro, as configurações foram salvas com sucesso, porém é necessário que o serviço de gravação seja reiniciado, execute o configurador como administrador ou em caso de dúvidas entre em contato com suporte da Lansaro.");
             }

         }

         private static ServicoDeGerenciadorDeServicos ObtenhaServicoGerenciador()
         {
             if (_SrvGerenciador == null) _SrvGerenciador = new ServicoDeGerenciadorDeServicos();
             return _SrvGerenciador;
         }

         /// <summary>
         /// Only Running counts as running; Paused and both pending states return false, so a
         /// service that is still starting reports not running. Reading Status throws
         /// InvalidOperationException when the service does not exist, and the catch maps that to
         /// false.
         /// </summary>
         public static bool ServicoEstaEmExecucao()
         {
             ServiceController ControladorDoServico;
             ControladorDoServico = new ServiceController("Lansaro_Gerenciador_Servicos");
             try
             {
                 switch (ControladorDoServico.Status)
                 {
                     case ServiceControllerStatus.Running:
                         return true;
                     case ServiceControllerStatus.Stopped:
                         return false;
                     case ServiceControllerStatus.Paused:
                         return false;
                     case ServiceControllerStatus.StopPending:
                         return false;
                     case ServiceControllerStatus.StartPending:
                         return false;
                     default:
                         return false;
                 }
             }
             catch (Exception)
             {
                 return false;
             }
             finally
             {
                 // finally runs after the return value is chosen, so the controller is disposed on
                 // every path.
                 ControladorDoServico.Dispose();
                 ControladorDoServico = null;
             }
         }

         /// <summary>
         /// Any status other than Running gives true. A failed status read gives false here too, so
         /// both query methods return false when the service cannot be queried.
         /// </summary>
         public static bool ServicoEstaParado()
         {
             ServiceController ControladorDoServico;
             ControladorDoServico = new ServiceController("Lansaro_Gerenciador_Servicos");
             try
             {
                 switch (ControladorDoServico.Status)
                 {
                     case ServiceControllerStatus.Running:
                         return false;
                     case ServiceControllerStatus.Stopped:
                         return true;
                     case ServiceControllerStatus.Paused:
                         return true;
                     case ServiceControllerStatus.StopPending:
                         return true;
                     case ServiceControllerStatus.StartPending:
                         return true;
                     default:
                         return true;
                 }
             }
             catch (Exception)
             {
                 return false;
             }
             finally
             {
                 ControladorDoServico.Dispose();
                 ControladorDoServico = null;
             }
         }

         public static bool InicieServicoDeGravacao()
         {
             ServiceController ControladorDoServico;
             ControladorDoServico = new ServiceController("Lansaro_Gerenciador_Servicos");
             try
             {
                 // WaitForStatus throws System.ServiceProcess.TimeoutException if Running is not
                 // reached within 2.5 s. That exception, or Start failing (already running, not
                 // installed, no rights), goes to the catch, shows the warning and leads to false.
                 TimeSpan timeout = TimeSpan.FromMilliseconds(2500);
                 ControladorDoServico.Start();
                 ControladorDoServico.WaitForStatus(ServiceControllerStatus.Running, timeout);
                 // The result comes from a fresh status query with its own controller, not from
                 // the wait.
                 return ServicoEstaEmExecucao();
             }
             catch(Exception)
             {
                 UtilMsgBox.ExibaMsgAdvertencia(String.Format("Não foi possivel iniciar o serviço de gravação, verifique se o mesmo foi instalado ou se o usuário {0} possui privilégios de administrador.",Environment.UserName));
             }
             finally
             {
                 ControladorDoServico.Dispose();
                 ControladorDoServico = null; 
             }
             // Reached only after the catch, since the try path always returns.
             return false;
         }

         /// <summary>
         /// Follows the same steps as InicieServicoDeGravacao but waits for Stopped and confirms
         /// through ServicoEstaParado. A false result means the stop was not confirmed.
         /// </summary>
         public static bool PareServicoDeGravacao()
         {
             ServiceController ControladorDoServico;
             ControladorDoServico = new ServiceController("Lansaro_Gerenciador_Servicos");
             try
             {
                 TimeSpan timeout = TimeSpan.FromMilliseconds(2500);
                 ControladorDoServico.Stop();
                 ControladorDoServico.WaitForStatus(ServiceControllerStatus.Stopped, timeout);
                 return ServicoEstaParado();
             }
             catch (Exception)
             {
                 UtilMsgBox.ExibaMsgAdvertencia(String.Format("Não foi possivel parar o serviço de gravação, verifique se o mesmo foi instalado ou se o usuário {0} possui privilégios de administrador.",Environment.UserName));
             }
             finally
             {
                 ControladorDoServico.Dispose();
                 ControladorDoServico = null; 
             }
             return false;
         }
     }
 }
