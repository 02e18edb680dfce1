/*
 * Checks the product side: building the batch of new products, pricing with or without the class
 * discount, storing the ids the service returns, finding products changed after a timestamp, and
 * the full send cycle. The first three tests work directly on the Ambiente's database and on
 * Param. The last one also logs in through ProcessaProd and runs a frmPrincipal's Processamento,
 * with Param.dtUltAtualiz carrying the timestamp from one round to the next. Param.descontoClasse
 * switches the price rule, so each test sets it before the calls it checks.
 */
using System;
using System.IO;
using System.Linq;
using AppFarmaDig.BLL;
using AppFarmaDig.DTO;
using Newtonsoft.Json.Linq;
using Xunit;

namespace AppFarmaDig.Tests
{
    public class ProdutosTests
    {
        /// <summary>
        /// Finds a product by cod_product in a parsed batch; a missing product gives null, which
        /// then fails as a NullReferenceException at the caller's indexer.
        /// </summary>
        private static JToken Produto(JObject lote, int codigo) =>
            lote["products"].FirstOrDefault(p => (int)p["cod_product"] == codigo);

        [Fact]
        public void RetProdutosNovos_AplicaARegraDePrecoEOsFiltros()
        {
            using (new Ambiente())
            {
                // Without the class discount, product 1 has a price of 10 and a priceOffer of 0
                // (no offer), while product 2 carries an offer equal to its price.
                Param.descontoClasse = false;
                var lote = JObject.Parse(OperacoesProds.RetProdutosNovos());
                Assert.Equal(new[] { 1, 2, 3 }, lote["products"].Select(p => (int)p["cod_product"]).OrderBy(c => c));
                Assert.Equal(new object[] { 10m, 0m }, new object[] { (decimal)Produto(lote, 1)["price"], (decimal)Produto(lote, 1)["priceOffer"] });
                Assert.Equal(new object[] { 17.9m, 17.9m, "retention", true, 12 },
                    new object[] { (decimal)Produto(lote, 2)["price"], (decimal)Produto(lote, 2)["priceOffer"], (string)Produto(lote, 2)["distribution_type"], (bool)Produto(lote, 2)["uso_continuo"], (int)Produto(lote, 2)["stock"] });
                Assert.Equal("FARMACEUTICA EXEMPLO", (string)Produto(lote, 1)["manufacturer"]);

                // With the discount on, product 1 drops from 10 to 9, a tenth off, given as both
                // price and offer, and product 3 shows 10.2 for both; product 2 stays at 17.9, so
                // its class gives no discount.
                Param.descontoClasse = true;
                lote = JObject.Parse(OperacoesProds.RetProdutosNovos());
                Assert.Equal(new object[] { 9m, 9m }, new object[] { (decimal)Produto(lote, 1)["price"], (decimal)Produto(lote, 1)["priceOffer"] });
                Assert.Equal(17.9m, (decimal)Produto(lote, 2)["price"]);
                Assert.Equal(new object[] { 10.2m, 10.2m }, new object[] { (decimal)Produto(lote, 3)["price"], (decimal)Produto(lote, 3)["priceOffer"] });
            }
        }

        [Fact]
        public void AtualizaInclusoes_GuardaOsIdsDaRespostaEEnviadosSaemDosNovos()
        {
            using (var amb = new Ambiente())
            {
                // The reply lists two id/cod_product pairs; the return value counts the products
                // updated, and each id is stored in that product's CodFDig.
                Assert.Equal(2, OperacoesProds.AtualizaInclusoes("[{\"id\":7,\"cod_product\":1,\"cod_drugstore\":\"501\"},{\"id\":8,\"cod_product\":3,\"cod_drugstore\":\"501\"}]"));
                Assert.Equal("7|8", amb.Banco().RetornaReader("SELECT (SELECT CodFDig FROM Produto WHERE Cod_prod = 1), (SELECT CodFDig FROM Produto WHERE Cod_prod = 3)"));
                // Products 1 and 3 now have a CodFDig, so only product 2 still counts as new.
                Assert.Equal(new[] { 2 }, JObject.Parse(OperacoesProds.RetProdutosNovos())["products"].Select(p => (int)p["cod_product"]));
            }
        }

        [Fact]
        public void RetProdutoAlt_TrazOsAlteradosDepoisDoCarimboEAClasseComDesconto()
        {
            using (var amb = new Ambiente())
            {
                var bd = amb.Banco();
                // ExecutaSql runs statements split on the given char: every product gets CodFDig
                // equal to its code plus 100, then product 1 alone gets a new price, stock and
                // Ultima_mov.
                bd.ExecutaSql("UPDATE Produto SET CodFDig = Cod_prod + 100|UPDATE Produto SET Pvenda = 11, Estoque = 30, Ultima_mov = '02/12/2026 11:00:00' WHERE Cod_prod = 1", '|');
                Param.descontoClasse = false;
                // Only product 1 (id 101) counts as changed, and dt comes back as its Ultima_mov,
                // the newest change seen.
                var lista = OperacoesProds.RetProdutoAlt(out DateTime dt);
                Assert.Equal(new[] { "101" }, lista.Select(p => p.id));
                Assert.Equal(new object[] { 11m, 0m, 30 }, new object[] { lista[0].price, lista[0].priceOffer, lista[0].stock });
                Assert.Equal(new DateTime(2026, 12, 2, 11, 0, 0), dt);

                // With the mark set to that same moment, nothing is returned: a change exactly at
                // the mark is not picked up again, and dt stays the same.
                Param.dtUltAtualiz = "02/12/2026 11:00:00";
                Assert.Empty(OperacoesProds.RetProdutoAlt(out dt));
                Assert.Equal(new DateTime(2026, 12, 2, 11, 0, 0), dt);

                // A class change after the mark brings in that class's products (ids 101, 102 and
                // 105) even with an old Ultima_mov, and dt moves to the class's Ultima_alt; with
                // the discount on, product 1 at 11 less 20% gives 8.8.
                bd.ExecutaSql("UPDATE Classes SET [Desc] = 20, Ultima_alt = '03/12/2026 08:00:00' WHERE Nome = 'MEDICAMENTOS'", '|');
                Param.descontoClasse = true;
                lista = OperacoesProds.RetProdutoAlt(out dt);
                Assert.Equal(new[] { "101", "102", "105" }, lista.Select(p => p.id).OrderBy(i => i));
                Assert.Equal(new object[] { 8.8m, 8.8m }, new object[] { lista.First(p => p.id == "101").price, lista.First(p => p.id == "101").priceOffer });
                Assert.Equal(new DateTime(2026, 12, 3, 8, 0, 0), dt);
                // Storing dt in the dd/MM/yyyy HH:mm:ss form, as the earlier mark was written,
                // empties the list again.
                Param.dtUltAtualiz = dt.ToString("dd/MM/yyyy HH:mm:ss");
                Assert.Empty(OperacoesProds.RetProdutoAlt(out dt));
            }
        }

        [Fact]
        public void Processamento_EnviaOsNovosUmaVezEAsAlteracoesMovendoOCarimbo()
        {
            Ambiente.Isolado(() =>
            {
                using (var amb = new Ambiente())
                {
                    // Login uses operation 1 with the test credentials; the store code and token
                    // it returns are put in Param for the sends that follow.
                    var auth = Funcoes.RetObj<AutenticDTO>(OperacoesProds.ProcessaProd(1, "{\"login\":\"11222333000181\",\"pass\":\"farma123\"}"));
                    Param.cod_drugstore = auth.cod_drugstore;
                    Param.tokenAcesso = auth.access_token;
                    var form = new frmPrincipal();
                    var bd = amb.Banco();
                    // UltAtFdig.cfg gets a timestamp earlier than every product change, and
                    // VerificaArquivos is expected to accept it.
                    File.WriteAllText(Path.Combine(Ambiente.Pasta, "UltAtFdig.cfg"), "01/12/2026 10:00:00\r\n");
                    Assert.True((bool)Ambiente.Chama(form, "VerificaArquivos"));

                    // In the first round, products 1 to 3 are sent: the JSON read from
                    // amb.Produtos is keyed by each product's stored CodFDig, while products 4 and
                    // 5 get none.
                    Ambiente.Chama(form, "Processamento");
                    var enviados = JObject.Parse(File.ReadAllText(amb.Produtos))["products"];
                    Assert.Equal(new[] { 1, 2, 3 }, enviados.Children<JProperty>().Select(p => (int)p.Value["cod_product"]).OrderBy(c => c));
                    foreach (var p in enviados.Children<JProperty>())
                        Assert.Equal(p.Name, bd.ExecutaSqlRet("SELECT CodFDig FROM Produto WHERE Cod_prod = " + p.Value["cod_product"]));
                    Assert.Equal("", bd.ExecutaSqlRet("SELECT CodFDig FROM Produto WHERE Cod_prod = 4") + bd.ExecutaSqlRet("SELECT CodFDig FROM Produto WHERE Cod_prod = 5"));

                    // After product 3 changes past the mark, the next round's file still holds
                    // three entries, one of them product 3 with its new price and stock.
                    bd.ExecutaSql("UPDATE Produto SET Pvenda = 13.50, Estoque = 7, Ultima_mov = '05/12/2026 14:30:00' WHERE Cod_prod = 3", '|');
                    Ambiente.Chama(form, "Processamento");
                    enviados = JObject.Parse(File.ReadAllText(amb.Produtos))["products"];
                    Assert.Equal(3, enviados.Count());
                    var alterado = enviados.Children<JProperty>().Single(p => (int)p.Value["cod_product"] == 3).Value;
                    Assert.Equal(new object[] { 13.5m, 7 }, new object[] { (decimal)alterado["price"], (int)alterado["stock"] });
                    Assert.Equal("Aguardando o Processamento...", form.LblInfo.Text);
                    // After this check, Param.dtUltAtualiz holds the Ultima_mov of the last change
                    // sent.
                    Assert.True((bool)Ambiente.Chama(form, "VerificaArquivos"));
                    Assert.Equal("05/12/2026 14:30:00", Param.dtUltAtualiz);

                    // A refused batch is logged once, not sent again and again.
                    Param.tokenAcesso = "vencido";
                    // Clearing product 1's CodFDig makes it new again, so the round has something
                    // to send under the bad token.
                    bd.ExecutaSql("UPDATE Produto SET CodFDig = '' WHERE Cod_prod = 1", '|');
                    Ambiente.Chama(form, "Processamento");
                    // Assert.Single requires exactly one line in inclusao_.log to carry the
                    // refusal.
                    Assert.Single(File.ReadAllLines(Path.Combine(Ambiente.Pasta, "LogFDig", "inclusao_.log")), l => l.Contains("invalid token"));
                }
            });
        }
    }
}
