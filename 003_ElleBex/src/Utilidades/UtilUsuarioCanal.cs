 /*
  * Builds the small channel tiles that show a channel's label, user name and photo. User records
  * are loaded once from ServicoDeUsuarioDeCanal into a static cache and then searched by channel
  * number. The cache is padded with placeholder users so that channels 1 to 128 each have an
  * entry. Photos are looked up by channel in the user image folder, with a default picture as
  * fallback.
  */
 using Lansaro_Componentes.ObjetosDeNegocio;
 using Lansaro_Componentes.Servicos;
 using Lansaro_Componentes.Utilidades;
 using System;
 using System.Collections.Generic;
 using System.IO;
 using ElleBex;
 using ElleBex.UserControls;
 
 
 namespace ElleBex.Utilidades
 {
     class UtilUsuarioCanal
     {
         static List<UsuarioDoCanal> _ListaUsuarioCanal = null;
         static ServicoDeUsuarioDeCanal _SrvUsuarioCanal = null;
         /// <summary>
         /// The real channel is converted with UtilCanal first, so the label, user and photo all
         /// use the shifted number. For shifted channel 7 the label is "Canal 07", and a user whose
         /// name equals that label (a placeholder) shows as "Sem usuário". Returns null when no
         /// user matches.
         /// </summary>
         public static ElleBex.UserControls.UsrInfoCanal ObtenhaUserControlInfoCanal(int CanalReal, int PrimeiraLinha)
         {
             int CanalDeslocado = UtilCanal.ObtenhaNumeroCanalDeslocado(CanalReal, PrimeiraLinha);
             UsuarioDoCanal Usr = ObtenhaUsuarioDoCanal(CanalDeslocado);
             if (Usr != null)
             {
                 ElleBex.UserControls.UsrInfoCanal UserControlInfoCanal = new UsrInfoCanal();
                 String NomeCanal = "Canal " + CanalDeslocado.ToString("00");
                 UserControlInfoCanal.lblCanal.Content = NomeCanal;
                 UserControlInfoCanal.lblNomeUser.Content = String.Equals(NomeCanal,Usr.NomeDoUsuario)?"Sem usuário":Usr.NomeDoUsuario;
                 UtilImagem.MostreImagem(UserControlInfoCanal.UserImage,ObtenhaImagemUsuario(CanalDeslocado));
                 return UserControlInfoCanal;
             }
             else
                 return null;
         }

         private static UsuarioDoCanal ObtenhaUsuarioDoCanal(int CanalDeslocado)
         {
             try
             {
                 // Any exception is swallowed and gives null. This includes a null cache after a
                 // failed load, because foreach over null throws.
                 List<UsuarioDoCanal> ListaUser = ObtenhaTodosUsuarioCanal();
                 foreach (UsuarioDoCanal item in ListaUser)
                     if (item.CanalDoUsuario == CanalDeslocado)
                         return item;

             }
             catch { }
             return null;
         }

         private static List<UsuarioDoCanal> ObtenhaTodosUsuarioCanal()
         {
            try
            { 
              // The users are loaded only once. A failed load leaves the cache null, so the next
              // call retries and shows the warning again. Placeholders are added directly to the
              // list the service returned.
              if (_ListaUsuarioCanal == null)
              {
                _ListaUsuarioCanal = ObtenhaServicoDeUsuarioDeCanal().ObtenhaTodosUsuariosDeCanal();
                    // Each channel from 1 to 128 that is missing gets a placeholder built from i
                    // and named "Canal NN", so channel 5 becomes "Canal 05". Channels outside this
                    // range that come from the service are kept as they are.
                    for (int i = 1; i <= 128; i++)
                    {
                        if (!ListaUsuarioContem(i, _ListaUsuarioCanal))
                            _ListaUsuarioCanal.Add(new UsuarioDoCanal(i, i, "Canal " + i.ToString("00"), "", "", "", "", "", "", "", ""));
                    }
               }
                  return _ListaUsuarioCanal;
            }
                catch
                {
                    UtilMsgBox.ExibaMsgAdvertencia("Há um problema com o Banco de Dados, verifique se os arquivos estão nas pastas corretas!");
                    return _ListaUsuarioCanal;
                    
                }
         }

         /// <summary>
         /// Linear scan, so padding can cost up to 128 passes over the list.
         /// </summary>
         private static bool ListaUsuarioContem(int Canal, List<UsuarioDoCanal> Lista)
         {
             foreach (UsuarioDoCanal u in Lista)
                 if (u.CanalDoUsuario == Canal)
                     return true;
             return false;
         }

         public static String ObtenhaImagemUsuario(int Canal)
         {
             String Dir = UtilDiretorio.ObtenhaDiretorioImagemUsuarios();
             // The channel is zero-padded to five digits, so channel 7 looks for "user_00007.jpg".
             // If that file is missing, the app's "user_default.png" path is returned without
             // checking that it exists.
             String Full = Path.Combine(Dir, "user_" + Canal.ToString("00000") + ".jpg");
             FileInfo Info = new FileInfo(Full);
             if (!Info.Exists)
             {
                 return (Path.Combine(UtilDiretorio.ObtenhaDiretorioDeImagensDaApp(),"user_default.png"));
             }
             else
                 return (Info.FullName);
         }

         private static ServicoDeUsuarioDeCanal ObtenhaServicoDeUsuarioDeCanal()
         {
             if (_SrvUsuarioCanal == null)
                 _SrvUsuarioCanal = new ServicoDeUsuarioDeCanal();
             return _SrvUsuarioCanal;
         }
     }
 }
