/*
 * Moves product data between the local MCDados database and a remote HTTP service.
 * RetProdutosNovos and RetProdutoAlt read product rows and turn each into a DTO with a derived
 * price and offer price; rows that fail to parse are logged and skipped. ProcessaProd starts one
 * request chosen by its tipo, and the Http* method it calls writes the reply into the shared
 * respJson; ProcessaProd polls that field for about a minute and then returns it.
 * AtualizaInclusoes takes a reply that lists created products and writes each returned id into
 * CodFDig, which moves a product out of the new-product query and into the changed-product query.
 * Every part reads settings from Param, so endPoint, servidor, cod_drugstore and tokenAcesso must
 * be set first.
 */
using AppFarmaDig.DTO;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Windows.Forms;
using static AppFarmaDig.BLL.Funcoes;

namespace AppFarmaDig.BLL
{
    class OperacoesProds
    {
        /// <summary>
        /// Holds the reply of the current request. The Http* methods write it and ProcessaProd polls
        /// it, so only one call waits at a time; a request whose wait ended may still be in flight.
        /// </summary>
        static string respJson = "";

        /// <summary>
        /// Counts the calls of ProcessaProd. A reply is kept only while the call that asked for it
        /// is still the current one, so a reply that comes after its wait ended is dropped.
        /// </summary>
        static int pedidoAtual = 0;

        #region Processa Produtos
        /// <summary>
        /// Returns the reply text, or "" when no reply arrives within the wait. Tipo 1
        /// authenticates, 2 posts a batch of new products, 3 puts one changed product, 4 reads open
        /// orders and 5 reads a status from another server. Any other tipo starts nothing and
        /// returns "" after the full wait, so the caller blocks for up to about 60 seconds.
        /// </summary>
        public static string ProcessaProd(int tipo, string jSon = "")
        {
            // Cleared first so that a reply left by an earlier call cannot end this wait at once.
            respJson = "";
            // Each call gets a new request number. A request still running from an earlier call
            // compares its saved number with this one and drops its reply.
            pedidoAtual++;
            switch (tipo)
            {
                case 1:
                    HttpAutenticar(jSon);
                    break;

                case 2:
                    HttpIncluir(jSon);
                    break;

                case 3:
                    HttpAlterar(jSon);
                    break;

                case 4:
                    HttpRetPedidos();
                    break;

                case 5:
                    HttpRetStatusFDig();
                    break;
            }

            // The check runs before each pause, so a reply that was set synchronously (tipo 5,
            // which never awaits) returns without delay. Each round pauses one second, so a silent
            // server costs about 60 s and the result is "".
            for (int i = 1; i <= 60; i++)
            {
                if (respJson != "")
                    break;
                // Pause pumps the message queue. When this runs on the UI thread, the awaited HTTP
                // calls resume through that queue, so without DoEvents respJson would only be set
                // after the loop had ended.
                Pause(1);
            }

            return respJson;
        }
        #endregion

        #region Retorna Produtos Novos
        /// <summary>
        /// Builds one JSON batch of up to 450 active products that have no CodFDig yet and a
        /// barcode longer than 7 characters. Returns "" when no rows are found or when every row
        /// fails.
        /// </summary>
        public static string RetProdutosNovos()
        {
            OperacoesBD Banco = new OperacoesBD(Param.servidor, "MCDados", "appuser", "<db-password>");
            DataTable DTResult;
            string jSon = "";
            string distrType = "";

            string selWhere = " WHERE [Status] = 'A' AND LEN(CodFDig) = 0 AND LEN(Codbarras) > 7";
            string sql = "SELECT TOP 450 Cod_prod, Codbarras, Descricao, Unidade, Fabricante, Classe, RTRIM([Desc]) [Desc], RTRIM(DescMax) DescMax, RTRIM(Estoque) Estoque, Pvenda, Desconto, Fracionado, RTRIM(Sngpc) Tipo, RTRIM(UsoCont) UsoCont FROM Produto JOIN Classes ON Classes.Nome = Produto.Classe" + selWhere;

            DTResult = Banco.RetornaTable(sql);
            int linhas = DTResult.Rows.Count;

            if (linhas > 0)
            {
                ProdutoEnvDTO prodEnvDTO = new ProdutoEnvDTO();
                prodEnvDTO.cod_drugstore = Param.cod_drugstore;

                for (int i = 0; i < DTResult.Rows.Count; i++)
                {
                    try
                    {
                        ProdutoEnvDTO.produto prod = new ProdutoEnvDTO.produto();
                        // Estoque is trimmed text. A value that isn't a whole number makes
                        // int.Parse throw, and the row is logged and left out.
                        int stock = int.Parse(DTResult.Rows[i].Field<string>("Estoque"));
                        decimal price;
                        decimal Descto;
                        decimal DesctoMax;
                        decimal DesctoClasse;

                        // The Tipo column (Sngpc, trimmed) picks the distribution type: "1" gives
                        // presentation, "2" gives retention, and anything else, null included,
                        // gives free.
                        string tipo = DTResult.Rows[i].Field<string>("Tipo");
                        switch (tipo)
                        {
                            case "1":
                                distrType = "presentation";
                                break;

                            case "2":
                                distrType = "retention";
                                break;

                            default:
                                distrType = "free";
                                break;
                        }

                        #region trata Descontos
                        price = DTResult.Rows[i].Field<decimal>("Pvenda");
                        Descto = DTResult.Rows[i].Field<decimal>("Desconto");
                        DesctoMax = decimal.Parse(DTResult.Rows[i].Field<string>("DescMax"));
                        DesctoClasse = decimal.Parse(DTResult.Rows[i].Field<string>("Desc"));

                        // Desconto holds a price, not a percent: when it is above zero it becomes
                        // both the price and the offer. When it is zero and class discounts are
                        // on, the product's DescMax percent is used, or the class's Desc percent
                        // if DescMax is zero. Example: Pvenda 20.00, DescMax 0 and Desc 10 give
                        // perc 0.90, so price and offer are both 18.00. When no percent applies,
                        // or class discounts are off and Desconto is zero, the price stays at
                        // Pvenda and the offer stays 0.
                        if (Descto == 0 && Param.descontoClasse)
                        {
                            Descto = DesctoMax > 0 ? DesctoMax : DesctoClasse;
                            if (Descto > 0)
                            {
                                decimal perc = (100 - Descto) / 100;
                                // Decimal Math.Round to 2 places rounds a midpoint to even. For
                                // example, 10.05 × 0.5 = 5.025 becomes 5.02.
                                Descto = Math.Round(price * perc, 2);
                                price = Descto;
                            }
                        }
                        else
                        {
                            if (Descto > 0)
                                price = Descto;
                        }
                        #endregion

                        #region Monta JSon

                        prod.cod_drugstore = Param.cod_drugstore;
                        prod.cod_product = DTResult.Rows[i].Field<int>("Cod_prod");
                        prod.img_photo = "";
                        
                        //Pegando CodigoBarras
                        prod.ean_code = DTResult.Rows[i].Field<string>("Codbarras");
                        prod.manufacturer = Funcoes.RemoveAcentos(DTResult.Rows[i].Field<string>("Fabricante"));
                        prod.product_description = Funcoes.RemoveAcentos(DTResult.Rows[i].Field<string>("Descricao"));
                        prod.product_name = Funcoes.RemoveAcentos(DTResult.Rows[i].Field<string>("Descricao"));
                        prod.unity = "1";
                        prod.unity_type = DTResult.Rows[i].Field<string>("Unidade");
                        prod.category = Funcoes.RemoveAcentos(DTResult.Rows[i].Field<string>("Classe"));
                        prod.stock = stock;
                        prod.price = price;
                        prod.priceOffer = Descto;
                        prod.active = true;
                        prod.distribution_type = distrType;
                        // UsoCont is trimmed text read as a number, so "1" sets the flag and "0"
                        // clears it. Text that isn't numeric throws and drops the row.
                        prod.uso_continuo = (int.Parse(DTResult.Rows[i].Field<string>("UsoCont")) == 1);

                        prodEnvDTO.products.Add(prod);

                        #endregion
                    }
                    catch (Exception ex)
                    {
                        // Failed rows are skipped, so the batch can hold fewer products than the
                        // rows read.
                        Funcoes.CriaLog("Envio_produtos_novos", ex.Message + "\rCodigo: " + DTResult.Rows[i].Field<int>("Cod_prod").ToString());
                    }
                }

                // When every row has failed, the list is empty and the method returns "", the same
                // as when there are no rows.
                if (prodEnvDTO.products.Count > 0)
                {
                    JsonSerialize Json = new JsonSerialize();
                    jSon = Json.ConverteObjectParaJSon<ProdutoEnvDTO>(prodEnvDTO);
                }
            }

            DTResult.Dispose();
            DTResult = null;
            Banco = null;

            return jSon;
        }
        #endregion

        #region Retorna Produtos Alterados pela Drugstore
        /// <summary>
        /// Returns products that already have a marketplace id and changed after
        /// Param.dtUltAtualiz. dtInicio ends as the latest Ultima_mov read (with class discounts
        /// on, or the class's Ultima_alt when later), or stays the start date when there are no rows.
        /// </summary>
        public static List<ProdutoPutDTO> RetProdutoAlt(out DateTime dtInicio)
        {
            OperacoesBD Banco = new OperacoesBD(Param.servidor, "MCDados", "appuser", "<db-password>");
            List<ProdutoPutDTO> listaProdutos = new List<ProdutoPutDTO>();
            ProdutoPutDTO produto;
            DataTable DTResult;
            // DateTime.Parse reads Param.dtUltAtualiz with the current culture. It throws when the
            // value is null or not a date, before any query runs.
            dtInicio = DateTime.Parse(Param.dtUltAtualiz);
            string selJoin = "";
            string selWhere = "";

            // With class discounts off, a class change cannot change any price computed here, so
            // only Ultima_mov is filtered and the rows come sorted by it. With class discounts on,
            // a class whose Ultima_alt is newer brings in all of its products that already have a
            // CodFDig.
            if (!Param.descontoClasse)
            {
                selJoin = " FROM Produto JOIN Classes ON Classes.Nome = Produto.Classe";
                // The date is written as ISO 8601 text (yyyy-MM-ddTHH:mm:ss), which the server reads
                // the same whatever its date format.
                selWhere = " WHERE Ultima_mov > '" + dtInicio.ToString("s") + "' AND LEN(CodFDig) > 0 ORDER BY Ultima_mov";
            }
            else
            {
                selJoin = " FROM Produto JOIN Classes ON Classes.Nome = Produto.Classe";
                selWhere = " WHERE(Produto.Ultima_mov > '" + dtInicio.ToString("s") + "' OR Classes.Ultima_alt > '" + dtInicio.ToString("s") + "') AND LEN(CodFDig) > 0";
            }

            // Both branches join Classes, so a product whose Classe matches no class name is never
            // returned.
            string sql = "SELECT Cod_prod, Codbarras, Descricao, Unidade, Fabricante, Classe, RTRIM([Desc]) Descto, RTRIM(DescMax) DescMax, RTRIM(Estoque) Estoque, Pvenda, Desconto, Fracionado, CodFDig, Ultima_mov, Classes.Ultima_alt, RTRIM(UsoCont) UsoCont" + selJoin + selWhere;

            DTResult = Banco.RetornaTable(sql);
            int linhas = DTResult.Rows.Count;
            if (linhas > 0)
            {
                for (int i = 0; i < DTResult.Rows.Count; i++)
                {
                    try
                    {
                        produto = new ProdutoPutDTO();
                        // The rows come in no set order: the stamp moves to the latest change read,
                        // and with class discounts on a change of the class counts too.
                        if (DTResult.Rows[i].Field<DateTime?>("Ultima_mov") > dtInicio) dtInicio = DTResult.Rows[i].Field<DateTime>("Ultima_mov");
                        if (Param.descontoClasse && DTResult.Rows[i].Field<DateTime?>("Ultima_alt") > dtInicio) dtInicio = DTResult.Rows[i].Field<DateTime>("Ultima_alt");
                        int stock = int.Parse(DTResult.Rows[i].Field<string>("Estoque"));
                        decimal price = DTResult.Rows[i].Field<decimal>("Pvenda");
                        decimal priceOffer = DTResult.Rows[i].Field<decimal>("Desconto");
                        decimal DesctoMax = decimal.Parse(DTResult.Rows[i].Field<string>("DescMax"));
                        // Descto here is the class's Desc column under another alias, not the
                        // product's Desconto.
                        decimal DesctoClasse = decimal.Parse(DTResult.Rows[i].Field<string>("Descto"));

                        // This is the same price rule as for new products: a Desconto above zero
                        // is both the offer and the price. Otherwise, with class discounts on, a
                        // DescMax or class percent gives the rounded discounted price for both.
                        if (priceOffer == 0 && Param.descontoClasse)
                        {
                            priceOffer = DesctoMax > 0 ? DesctoMax : DesctoClasse;
                            if (priceOffer > 0)
                            {
                                decimal perc = (100 - priceOffer) / 100;
                                priceOffer = Math.Round(price * perc, 2);
                                price = priceOffer;
                            }
                        }
                        else
                        {
                            if (priceOffer > 0)
                                price = priceOffer;
                        }
                        
                        produto.cod_drugstore = Param.cod_drugstore;
                        produto.cod_product = DTResult.Rows[i].Field<int>("Cod_prod");
                        // CodFDig becomes the id, which HttpAlterar puts into the request URL.
                        produto.id = DTResult.Rows[i].Field<string>("CodFDig");

                        produto.img_photo = "";
                        
                        produto.ean_code = DTResult.Rows[i].Field<string>("Codbarras");

                        produto.manufacturer = Funcoes.RemoveAcentos(DTResult.Rows[i].Field<string>("Fabricante"));
                        produto.product_description = Funcoes.RemoveAcentos(DTResult.Rows[i].Field<string>("Descricao"));
                        produto.product_name = Funcoes.RemoveAcentos(DTResult.Rows[i].Field<string>("Descricao"));
                        produto.unity = "1";
                        produto.unity_type = DTResult.Rows[i].Field<string>("Unidade");
                        produto.category = Funcoes.RemoveAcentos(DTResult.Rows[i].Field<string>("Classe"));
                        produto.stock = stock;
                        produto.price = price;
                        produto.priceOffer = priceOffer;
                        produto.active = true;
                        // Changed products always go out with distribution type free, because
                        // Sngpc is not read by this query.
                        produto.distribution_type = "free";
                        produto.uso_continuo = (int.Parse(DTResult.Rows[i].Field<string>("UsoCont")) == 1);

                        listaProdutos.Add(produto);
                    }
                    catch (Exception ex)
                    {
                        // The stamp is taken before the row is parsed, so dtInicio may already
                        // have moved to the date of a row that is logged here and skipped.
                        Funcoes.CriaLog("Alteracao_produto", ex.Message + "\rCodigo: " + DTResult.Rows[i].Field<int>("Cod_prod").ToString());
                    }
                }
            }

            DTResult.Dispose();
            Banco = null;

            return listaProdutos;
        }
        #endregion

        #region Envia Produto Alterado para Drugstore
        /// <summary>
        /// Sends one changed product by PUT and only logs the outcome. A reply containing "error"
        /// or "timed out" is logged with the product code and description. An empty reply, meaning
        /// none arrived within the wait, matches neither test and leaves no log.
        /// </summary>
        public static void EnvProdutoAlt(ProdutoPutDTO produto)
        {
            JsonSerialize Json = new JsonSerialize();

            string jSon = Json.ConverteObjectParaJSon<ProdutoPutDTO>(produto);

            // This local respJson hides the static field of the same name; it holds the text that
            // ProcessaProd returned.
            string respJson = OperacoesProds.ProcessaProd(3, jSon);

            if (respJson.IndexOf("error") >= 0)
                CriaLog("alteracao", "Erro Na Alteração do Produto: " + produto.cod_product.ToString() + " - " + produto.product_description);

            if (respJson.IndexOf("timed out") >= 0)
                CriaLog("alteracao", "Time-out na Alteração do Produto: " + produto.cod_product.ToString() + " - " + produto.product_description);
        }
        #endregion

        #region HttpAutenticar
        /// <summary>
        /// The method is async void, so ProcessaProd cannot await it, and the reply is handed over
        /// only through respJson.
        /// </summary>
        static async void HttpAutenticar(string jSon)
        {
            // This is read before the first await, so it holds the number ProcessaProd has just
            // set for this call.
            int pedido = pedidoAtual;
            try
            {
                using (HttpClient client = new HttpClient())
                {
                    // The auth request is the only one sent without the bearer token.
                    string url = Param.endPoint + "/drugstore/auth";
                    var content = new StringContent(jSon, System.Text.Encoding.UTF8, "application/json");
                    // Replacing the header drops the charset parameter that StringContent added;
                    // the body is still encoded as UTF-8.
                    content.Headers.ContentType = new MediaTypeHeaderValue("application/json");
                    var response = await client.PostAsync(url, content);
                    string resposta = await response.Content.ReadAsStringAsync();
                    // An HTTP error status still yields a body, which is stored just like a
                    // success. Only an exception, such as a failed connection, leaves respJson
                    // empty.
                    if (pedido == pedidoAtual) respJson = resposta;
                }
            }
            catch (Exception)
            {
                // No reply: ProcessaProd returns "" when its wait ends.
            }
        }
        #endregion

        #region HttpIncluir
        static async void HttpIncluir(string jSon)
        {
            int pedido = pedidoAtual;
            try
            {
                using (HttpClient client = new HttpClient())
                {
                    string url = Param.endPoint + "/product/batch";
                    // Param.tokenAcesso is read when the request is built, so it must hold a token
                    // before tipo 2, 3 or 4 is used.
                    client.DefaultRequestHeaders.Add("Authorization", "Bearer " + Param.tokenAcesso);
                    var content = new StringContent(jSon, System.Text.Encoding.UTF8, "application/json");
                    content.Headers.ContentType = new MediaTypeHeaderValue("application/json");
                    var response = await client.PostAsync(url, content);
                    string resposta = await response.Content.ReadAsStringAsync();
                    if (pedido == pedidoAtual) respJson = resposta;
                }
            }
            catch (Exception)
            {
                // No reply: ProcessaProd returns "" when its wait ends.
            }
        }
        #endregion

        #region HttpAlterar
        static async void HttpAlterar(string jSon)
        {
            int pedido = pedidoAtual;
            JsonSerialize Json = new JsonSerialize();
            // The JSON is read back only to get the product id for the URL; the same text is sent
            // as the body.
            ProdutoPutDTO produto = Json.ConverteJSonParaObject<ProdutoPutDTO>(jSon);

            try
            {
                using (HttpClient client = new HttpClient())
                {
                    string url = Param.endPoint + "/product/" + produto.id;
                    client.DefaultRequestHeaders.Add("Authorization", "Bearer " + Param.tokenAcesso);
                    var content = new StringContent(jSon, System.Text.Encoding.UTF8, "application/json");
                    content.Headers.ContentType = new MediaTypeHeaderValue("application/json");
                    var response = await client.PutAsync(url, content);
                    string resposta = await response.Content.ReadAsStringAsync();
                    if (pedido == pedidoAtual) respJson = resposta;
                }
            }
            catch (Exception)
            {
                // No reply: ProcessaProd returns "" when its wait ends.
            }
        }
        #endregion

        #region HttpRetPedidos
        static async void HttpRetPedidos()
        {
            int pedido = pedidoAtual;
            try
            {
                using (HttpClient client = new HttpClient())
                {
                    // Open orders are fetched for Param.cod_drugstore.
                    string url = Param.endPoint + "/order/open/" + Param.cod_drugstore;
                    client.DefaultRequestHeaders.Add("Authorization", "Bearer " + Param.tokenAcesso);
                    var response = await client.GetAsync(url);
                    string resposta = await response.Content.ReadAsStringAsync();
                    if (pedido == pedidoAtual) respJson = resposta;
                }
            }
            catch (Exception)
            {
                // No reply: ProcessaProd returns "" when its wait ends.
            }
        }
        #endregion

        #region HttpRetStatusFDig
        /// <summary>
        /// There is no await here, so the method runs to its end inside ProcessaProd's switch and
        /// sets respJson before the polling loop starts; it does not check pedidoAtual. When no
        /// address is found it sets nothing, and ProcessaProd waits the full minute and returns "".
        /// </summary>
        static async void HttpRetStatusFDig()
        {
            string ipDmaster = Funcoes.RetornaIpDmaster();

            // The address is narrowed by PosVt with index 0 and the separator ','. An empty result
            // skips the query.
            ipDmaster = Funcoes.PosVt(ipDmaster, 0, ',');

            string ret = "";

            if (ipDmaster != "")
            {
                // Host and port are joined in the SQL Server "host,port" form. The login comes
                // from the UsuarioStatus and SenhaStatus app settings.
                OperacoesBD Banco = new OperacoesBD(ipDmaster + ",1666", "Rallalin", ConfigurationManager.AppSettings["UsuarioStatus"], ConfigurationManager.AppSettings["SenhaStatus"]);

                // Dots, slash and dash are stripped from the stored Cnpj so that it matches a
                // digits-only login: "12.345.678/0001-90" is compared as "12345678000190". Doubled
                // quotes keep the login inside the SQL literal, and a null login becomes "".
                string sql = "SELECT AppFDig FROM Clientes WHERE REPLACE(REPLACE(REPLACE(Cnpj,'.',''),'/',''),'-','') = '" + (Param.loginCliente ?? "").Replace("'", "''") + "'";
                ret = Banco.ExecutaSqlRet(sql);

                if (ret != "")
                {
                    // ret is inserted unquoted, so the reply is valid JSON only when the column
                    // holds a JSON literal such as a number or true/false.
                    respJson = "{\"statusFarmDig\":" + ret + "}";
                }
                else
                {
                    // This reply is plain text rather than JSON, so a caller that parses the reply
                    // must check for it.
                    respJson = "Cliente Não Localizado";
                }
            }
        }
        #endregion

        #region Atualiza Inclusao
        /// <summary>
        /// Returns how many products were updated. The reply is split as text rather than parsed as
        /// an array: brackets are removed, "}," becomes "};", and the result is split on ';'. For
        /// example, "[{A},{B}]" becomes "{A};{B}" and splits into "{A}" and "{B}". Each piece is
        /// read into a ProdutoRetDTO, and its id is stored in CodFDig for that Cod_prod.
        /// </summary>
        public static int AtualizaInclusoes(string json)
        {
            OperacoesBD Banco = new OperacoesBD(Param.servidor, "MCDados", "appuser", "<db-password>");
            int qtdProd = 0;

            json = json.Replace("[", "");
            json = json.Replace("]", "");
            json = json.Replace("},", "};");
            string[] arrayAux = json.Split(';');
            string log = "";

            for (int i = 0; i < arrayAux.Count(); i++)
            {
                ProdutoRetDTO prod = RetObj<ProdutoRetDTO>(arrayAux[i]);
                // Single quotes in the id are doubled to keep it inside the SQL literal;
                // cod_product goes in as its ToString text.
                string sql = "UPDATE Produto SET CodFDig = '" + prod.id.ToString().Replace("'", "''") + "' WHERE Cod_prod = " + prod.cod_product.ToString();
                int ret = Banco.ExecutaSql(sql, '|');
                // A result of 0 counts as a failure. Failures are collected into one log written
                // after the loop and are left out of the returned count.
                if (ret == 0)
                {
                    log = log + "Erro na atualização do Produto Codigo: " + prod.cod_product.ToString() + "  CodFDig: " + prod.id.ToString() + "\r";
                }
                else
                {
                    qtdProd++;
                }
            }

            if (log != "")
                CriaLog("erro_Inclusao", log);

            return qtdProd;
        }
        #endregion

        #region PAUSE
        /// <summary>
        /// Intervalo is in seconds, so 1 gives 1000 ms. Messages are pumped once before the sleep,
        /// and the window does not respond for the rest of that second.
        /// </summary>
        private static void Pause(double Intervalo)
        {
            int Delay = Convert.ToInt32(Intervalo * 1000);
            Application.DoEvents();

            System.Threading.Thread.Sleep(Delay);
        }
        #endregion
    }
}
