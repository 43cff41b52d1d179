 /*
  * Builds the product tiles for the main window. Every product reported by the product service
  * becomes an ElleBex.UserControls.Produto, and its frame, icon, settings icon and text colour
  * depend on whether it is installed. CarregueProdutos sends each product to TrateProdutoInstalado
  * or TrateProdutoNaoInstalado, which pick the image paths and call CrieProduto. CrieProduto fills
  * the tile, records installed products in the window's ProdutosInstalados and appends the tile to
  * a static list. MostreProdutos then places that list in stackProdutos with installed tiles
  * first, and opens the first tile's product through UtilAbreTela.
  */
 using Lansaro_Componentes.ObjetosDeNegocio;
 using Lansaro_Componentes.Servicos;
 using System;
 using System.Collections.Generic;
 using System.IO;
 using System.Windows;
 using System.Windows.Media;
 using ElleBex.UserControls;
 using ElleBex;
 using Lansaro_Componentes.Utilidades;
 using Lansaro_Componentes.Enumeradores;
 using ElleBex.Contantes;
 
 namespace ElleBex.Utilidades
 {
     class UtilProduto
     {
         /// <summary>
         /// Static list shared by CrieProduto, which appends to it, and MostreProdutos, which sorts
         /// and shows it. CarregueProdutos does not clear it.
         /// </summary>
         static List<UserControls.Produto> _ListaUserControlProduto = new List<Produto>();

         public static void CarregueProdutos(MainWindow JanelaPrincipal)
         {
             ServicoDeProdutoLansaro SrvProdutoLansaro = new ServicoDeProdutoLansaro();
             List<ProdutoLansaro> ListaPdp = SrvProdutoLansaro.ObtenhaTodosProdutosLansaro();
             foreach (ProdutoLansaro Pdp in ListaPdp)
             {
                 if (Pdp.EstaInstalado)
                 { TrateProdutoInstalado(Pdp, JanelaPrincipal); }
                 else
                     TrateProdutoNaoInstalado(Pdp, JanelaPrincipal);
             }
             MostreProdutos(JanelaPrincipal);
         }

         private static void MostreProdutos(MainWindow JanelaPrincipal)
         {
             // The panel is cleared first so that afterwards it holds exactly the list's current
             // tiles.
             JanelaPrincipal.stackProdutos.Children.Clear();
             // Comparing y to x sorts in descending order, so installed (true) tiles come before
             // not-installed (false) ones. List.Sort is not stable, so the order within each group
             // may differ from the service's order.
             _ListaUserControlProduto.Sort((x, y) => y.ProdutoLansaro.EstaInstalado.CompareTo(x.ProdutoLansaro.EstaInstalado));
             foreach (Produto item in _ListaUserControlProduto)
             {
                 JanelaPrincipal.stackProdutos.Children.Add(item);
             }

             // After the sort, the first tile is an installed product whenever at least one
             // exists. With no products, nothing is opened.
             if (_ListaUserControlProduto.Count > 0) 
                 UtilAbreTela.AbraUserControl(_ListaUserControlProduto[0].ProdutoLansaro,null);
         }

         private static void TrateProdutoInstalado(ProdutoLansaro P,MainWindow Tela)
         {
             // Dir starts as the images folder and is then reused as the product icon path.
             // Installed products get "moldura.png" and "config_azul.png".
             String Dir = UtilDiretorio.ObtenhaDiretorioDeImagensDaApp();
             String Img = Path.Combine(Dir, "moldura.png");
             String Eng = Path.Combine(Dir, "config_azul.png");
             switch (P.Produto)
             {
                 case ProdutosLansaro.USB:
                     Dir = Path.Combine(Dir, "usb.png");
                     break;
                 case ProdutosLansaro.IP_EVO:
                     Dir = Path.Combine(Dir, "ip_evo.png");
                     break;
                 case ProdutosLansaro.VOIP_EVO:
                     Dir = Path.Combine(Dir, "voip.png");
                     break;
                 case ProdutosLansaro.INBOX:
                     Dir = Path.Combine(Dir, "inbox.png");
                     break;
                 case ProdutosLansaro.E1:
                     Dir = Path.Combine(Dir, "e1.png");
                     break;
                 // For CHANNEL_BANK and any unlisted value no file name is appended, so
                 // CrieProduto receives the images folder itself as the icon path.
                 case ProdutosLansaro.CHANNEL_BANK:
                     break;
                 default:
                     break;
             }
             CrieProduto(Img, Dir, Eng, P,Tela);
         }

         /// <summary>
         /// Same mapping as TrateProdutoInstalado, but with the grey frame, the plain settings icon
         /// and the "_cinza" icon variants.
         /// </summary>
         private static void TrateProdutoNaoInstalado(ProdutoLansaro P,MainWindow Tela)
         {
             String Dir = UtilDiretorio.ObtenhaDiretorioDeImagensDaApp();
             String Img = Path.Combine(Dir, "moldura_cinza.png");
             String Eng = Path.Combine(Dir, "config.png");
             switch (P.Produto)
             {
                 case ProdutosLansaro.USB:
                     Dir = Path.Combine(Dir, "usb_cinza.png");
                     break;
                 case ProdutosLansaro.IP_EVO:
                     Dir = Path.Combine(Dir, "ip_evo_cinza.png");
                     break;
                 case ProdutosLansaro.VOIP_EVO:
                     Dir = Path.Combine(Dir, "voip_cinza.png");
                     break;
                 case ProdutosLansaro.E1:
                     Dir = Path.Combine(Dir, "e1_cinza.png");
                     break;
                 case ProdutosLansaro.INBOX:
                     Dir = Path.Combine(Dir, "inbox_cinza.png");
                     break;
                 case ProdutosLansaro.CHANNEL_BANK:
                     break;
                 default:
                     break;
             }
             CrieProduto(Img, Dir, Eng, P, Tela);
         }

         private static void CrieProduto(String Moldura, String Imagem, String Engrenagem, ProdutoLansaro Produto,MainWindow Tela)
         {
             ElleBex.UserControls.Produto UserControlProduto = new ElleBex.UserControls.Produto();

             UtilImagem.MostreImagem(UserControlProduto.moldura, Moldura);
             UtilImagem.MostreImagem(UserControlProduto.ImageProduto, Imagem);
             UtilImagem.MostreImagem(UserControlProduto.imgConfig, Engrenagem);

             UserControlProduto.lblNomeProduto.Content = Produto.DescricaoDoProduto;

             // define cor dos componentes do produto de acordo com o status de instalação
             String HexaCor = Produto.EstaInstalado ? Constantes.COR_AZUL : Constantes.COR_CINZA;

             // ConvertFromString parses the constant's colour string and throws FormatException if
             // the string is not a valid colour. The cast unboxes the returned object to Color.
             Color Cor = (Color)ColorConverter.ConvertFromString(HexaCor);
             UserControlProduto.lblNomeProduto.Foreground = new SolidColorBrush(Cor);
             UserControlProduto.lblConfig.Foreground = new SolidColorBrush(Cor);

             // The tile keeps its product so that MostreProdutos can sort by EstaInstalado and
             // open the first one.
             UserControlProduto.ProdutoLansaro = Produto; //injetando o produto no CC
             // Installed products are recorded on the window only here, so ProdutosInstalados is
             // complete only after CarregueProdutos has run.
             if (Produto.EstaInstalado)
                Tela.ProdutosInstalados.Add(Produto);

             _ListaUserControlProduto.Add(UserControlProduto);
         }

         /// <summary>
         /// Maps the open configuration screen to its product by runtime type, and only
         /// ConfigEvoIP, ConfigE1 and ConfigMonolinha are mapped. Anything else, including null,
         /// throws ApplicationException, so null is never returned despite the nullable type.
         /// </summary>
         public static ProdutosLansaro? ObtenhaProdutoLansaro(UIElement TelaEmConfig)
         {
             if (TelaEmConfig is ConfigEvoIP) //localiza a configuração do evoip
             {
                 return ProdutosLansaro.IP_EVO;
             }
             else if (TelaEmConfig is ConfigE1) //localiza a configuração do E1
             {
                 return ProdutosLansaro.E1;
             }
             else if (TelaEmConfig is ConfigMonolinha) //localiza a configuração do USB
             {
                 return ProdutosLansaro.USB;
             }
             throw new ApplicationException("Produto não implementado para obtenção da integração.");
         }

     }
 }
